#!/bin/sh
# Stand-in for com0com (stubs/com0com): virtual COM port pairs for DX Arena's Logger Link.
# Each pair is two pseudo-terminals joined by Debian's socat, linked as COM<a> and COM<b> in
# the program's working folder (Mono's SerialPort opens "COM10" there), and registered as
# \Device\com0com1<n> and \Device\com0com2<n> under HKLM\HARDWARE\DEVICEMAP\SERIALCOMM in the
# Mono registry that MONO_REGISTRY_PATH names, where ClassCom0comPairs reads them.
# Usage: com0com-pairs.sh <working folder> <registry folder> <a>:<b> [<a>:<b> ...]
# Run the program (and a logger such as rigctl) with LD_PRELOAD=<stubs/ptymodem/ built>, which
# gives the pseudo-terminals the null-modem's DTR/RTS lines. Stop: kill the printed pair ids.
set -e
dir=$1; registry=$2; shift 2
keydir="$registry/LocalMachine/hardware/devicemap/serialcomm"
mkdir -p "$dir" "$keydir"
values="<values>"
n=0
for pair in "$@"; do
    a=${pair%%:*}; b=${pair##*:}
    # A com0com pair outlives the programs on its ends. A pseudo-terminal hangs up when the last
    # program on its end closes it, so a sleeping holder keeps each end open (it reads nothing).
    # Killing the printed id stops the pair.
    (
        socat pty,raw,echo=0,link="$dir/COM$a" pty,raw,echo=0,link="$dir/COM$b" & link=$!
        while [ ! -e "$dir/COM$a" ] || [ ! -e "$dir/COM$b" ]; do sleep 0.1; done
        sleep 2147483647 <> "$dir/COM$a" & holdA=$!
        sleep 2147483647 <> "$dir/COM$b" & holdB=$!
        trap 'kill $link $holdA $holdB 2>/dev/null; exit 0' TERM
        wait $link
    ) &
    echo "pair $! COM$a<->COM$b"
    values="$values
<value name=\"\\Device\\com0com1$n\" type=\"string\">COM$a</value>
<value name=\"\\Device\\com0com2$n\" type=\"string\">COM$b</value>"
    n=$((n + 1))
done
printf '%s\n</values>\n' "$values" > "$keydir/values.xml"
