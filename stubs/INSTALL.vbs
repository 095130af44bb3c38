#!/bin/sh
# Stand-in for Windows Script Host running INSTALL.vbs: the program's startProcess runs it (found on
# PATH, see stubs/start) in the folder where the package was unpacked.
if [ -f INSTALL.vbs ]; then
    printf 'INSTALL.vbs started in %s\n' "$PWD"
else
    printf 'no INSTALL.vbs in %s\n' "$PWD" >&2
    exit 1
fi
