#!/usr/bin/env bash
# Stand-in for the Dranolia host program, which cannot be had here. It does the host's part of
# the file exchange in the program's folder (the first argument): it writes the heartbeat
# man_dbtofile.tis, takes each w_db_DatabaseCDR.tis into host_received.txt, and reads and deletes
# the published w_db_status.wes and w_db_hb.wes.
dir=$(cd "${1:-src/bin/Debug/net48}" && pwd) || exit 1
while :; do
    if [ ! -e "$dir/man_dbtofile.tis" ]; then
        # Field 2 is the .NET day of the week (Sunday 0) plus 89; field 3 is the folder and a backslash.
        printf 'DRANOLIA,HB,%d,%s\\\n' $(( $(date +%w) + 89 )) "$dir" > "$dir/man_dbtofile.host"
        mv "$dir/man_dbtofile.host" "$dir/man_dbtofile.tis"
    fi
    if [ -e "$dir/w_db_DatabaseCDR.tis" ]; then
        cat "$dir/w_db_DatabaseCDR.tis" >> "$dir/host_received.txt" && rm "$dir/w_db_DatabaseCDR.tis"
    fi
    for f in w_db_status.wes w_db_hb.wes; do
        [ -e "$dir/$f" ] && echo "$f: $(cat "$dir/$f")" && rm "$dir/$f"
    done
    sleep "${HOST_INTERVAL:-2}"
done
