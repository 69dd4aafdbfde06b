#!/bin/bash
# usage: .runtests.sh FILTER
cd /work/wt/policy4
MONO_IOMAP=all FONTCONFIG_FILE=$PWD/stubs/fonts/fonts.conf XDG_DATA_HOME=$(mktemp -d) MONO_REGISTRY_PATH=$(mktemp -d) LD_PRELOAD=$PWD/stubs/ptymodem/libptymodem.so timeout 1200 xvfb-run -a -s "-screen 0 1600x1000x24" dotnet test OpenShack.sln --filter "$1" 2>&1
