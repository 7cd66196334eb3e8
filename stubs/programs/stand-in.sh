#!/bin/sh
# Stand-in for the outside programs the suite launches (vendor tools, Windows tools such as regsvr32,
# schtasks, taskkill, sc, net, GARRIRA.exe ...). Installed under each program's name; it appends
# "<name> <arguments>" to the file named by IXVEVO_STUB_LOG and exits 0.
printf "%s\n" "$(basename "$0") $*" >> "${IXVEVO_STUB_LOG:-/dev/null}"
exit 0
