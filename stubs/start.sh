#!/usr/bin/env bash
# Stands in for UtilityCenter's Windows shortcut: brings up what the program needs from stubs/ (MariaDB with the
# Warehouse Pro schema, the Warehouse Pro install folder and its registry value), then runs bin/UtilityCenter.exe under
# Mono (under xvfb-run where there is no display). Mono's "C" locale has no culture name, and the program stores the
# culture's name as its first "Culture" setting, so a named locale is given for the first start.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/db.sh
bash stubs/whpro-env.sh
case "${LANG:-C}" in C|C.*|POSIX) export LANG=en_US.UTF-8 ;; esac
if [ -n "${DISPLAY:-}" ]; then
  MONO_IOMAP=all exec mono bin/UtilityCenter.exe "$@"
else
  MONO_IOMAP=all exec xvfb-run -a mono bin/UtilityCenter.exe "$@"
fi
