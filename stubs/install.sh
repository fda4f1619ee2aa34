#!/usr/bin/env bash
# Stands in for UtilityCenter's installer: puts beside the built program (bin/) what its parts read from the machine.
# - the en_US.UTF-8 locale (Debian's locales, localedef), so that under it Mono's default encoding is UTF-8;
# - 024's rules file, Exchange/ExchangeRules8.2.xml, in the program's working folder (GlobalData.AppWorkingFolder);
# - the scales vendor's ScaleUploader.exe (its stand-in, bin/ScaleUploader.exe) in %ProgramData%\Telbebex\Device Test
#   Tool (/usr/share under Mono), where 028 runs it.
# Usage: stubs/install.sh WORKING_FOLDER   (UtilityCenter's: /usr/share/Telbebex/UtilityCenter)
set -euo pipefail
cd "$(dirname "$0")/.."
W="$1"
if ! locale -a 2>/dev/null | grep -qix 'en_US.utf-\?8'; then
  if [ ! -f /usr/share/i18n/locales/en_US ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq locales >/dev/null
  fi
  localedef -i en_US -f UTF-8 en_US.UTF-8
fi
mkdir -p "$W/Exchange"
cp -f bin/DeviceDrivers/Exchange/ExchangeRules8.2.xml "$W/Exchange/"
T="/usr/share/Telbebex/Device Test Tool"
mkdir -p "$T"
cp -f bin/ScaleUploader.exe "$T/"
