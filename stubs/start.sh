#!/usr/bin/env bash
# Stands in for UtilityCenter's Windows shortcut: brings up what the program needs from stubs/ (MariaDB with the
# Warehouse Pro schema, the Warehouse Pro install folder and its registry value, the files the installer puts beside
# the program: stubs/install.sh), then runs bin/UtilityCenter.exe under Mono (under xvfb-run where there is no display)
# in its own folder, as the shortcut does. Mono's "C" locale has no culture name, and the program stores the culture's
# name as its first "Culture" setting, so a named locale is given for the first start.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/db.sh
bash stubs/whpro-env.sh
bash stubs/install.sh /usr/share/Telbebex/UtilityCenter
case "${LANG:-C}" in C|C.*|POSIX) export LANG=en_US.UTF-8 ;; esac
cd bin
if [ -n "${DISPLAY:-}" ]; then
  MONO_IOMAP=all exec mono UtilityCenter.exe "$@"
else
  MONO_IOMAP=all exec xvfb-run -a mono UtilityCenter.exe "$@"
fi
