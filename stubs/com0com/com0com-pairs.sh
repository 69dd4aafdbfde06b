#!/bin/sh
# Stand-in for com0com (stubs/com0com): virtual COM port pairs for DX Arena's Logger Link.
# Each pair is two pseudo-terminals joined by Debian's socat, linked as COM<a> and COM<b> in
# the program's working folder (Mono's SerialPort opens "COM10" there), and registered as
# \Device\com0com1<n> and \Device\com0com2<n> under HKLM\HARDWARE\DEVICEMAP\SERIALCOMM in the
# Mono registry that MONO_REGISTRY_PATH names, where ClassCom0comPairs reads them.
# Usage: com0com-pairs.sh <working folder> <registry folder> <a>:<b> [<a>:<b> ...]
# Run the program (and a logger such as rigctl) with LD_PRELOAD=<stubs/ptymodem/ built>, which
# gives the pseudo-terminals the null-modem's DTR/RTS lines. Stop: kill the printed socat ids.
set -e
dir=$1; registry=$2; shift 2
keydir="$registry/LocalMachine/hardware/devicemap/serialcomm"
mkdir -p "$dir" "$keydir"
values="<values>"
n=0
for pair in "$@"; do
    a=${pair%%:*}; b=${pair##*:}
    socat pty,raw,echo=0,link="$dir/COM$a" pty,raw,echo=0,link="$dir/COM$b" &
    echo "socat $! COM$a<->COM$b"
    values="$values
<value name=\"\\Device\\com0com1$n\" type=\"string\">COM$a</value>
<value name=\"\\Device\\com0com2$n\" type=\"string\">COM$b</value>"
    n=$((n + 1))
done
printf '%s\n</values>\n' "$values" > "$keydir/values.xml"
