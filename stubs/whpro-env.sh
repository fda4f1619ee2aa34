#!/usr/bin/env bash
# Stand-in for an installed Warehouse Pro: writes its install folder with the App.config that
# Telbebex.Setup.Configuration reads, and sets Mono's registry value HKLM\Software\Telbebex\Warehouse Pro
# "Install Path" to it, which WarehousePro.Init looks up.
# Usage: stubs/whpro-env.sh [folder]   (default /tmp/uc-whpro; UC_WHPRO_DIR also sets it)
# App.config appSettings keys: DatabaseType (SQL = SQL Server syntax), ServerName, DatabaseName, UserName, UserPassword
# (also read when present: DatabasePath, ReplicationServerName, OracleSID, UseThreading, UseTransactions).
set -euo pipefail
W="${1:-${UC_WHPRO_DIR:-/tmp/uc-whpro}}"
mkdir -p "$W"
cat > "$W/App.config" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <appSettings>
    <add key="DatabaseType" value="SQL" />
    <add key="ServerName" value="127.0.0.1" />
    <add key="DatabaseName" value="warehousepro" />
    <add key="UserName" value="whpro" />
    <add key="UserPassword" value="whpro" />
  </appSettings>
</configuration>
XML
# Mono keeps HKEY_LOCAL_MACHINE in /etc/mono/registry/LocalMachine: one folder per key (lower case), values in values.xml.
K="/etc/mono/registry/LocalMachine/software/telbebex/warehouse pro"
mkdir -p "$K"
esc=$(printf '%s' "$W" | sed -e 's/&/\&amp;/g' -e 's/</\&lt;/g' -e 's/>/\&gt;/g')
printf '<values>\n<value name="Install Path"\ntype="string">%s</value>\n</values>\n' "$esc" > "$K/values.xml"
echo "Warehouse Pro install folder $W (App.config), registry HKLM\\Software\\Telbebex\\Warehouse Pro \"Install Path\" set"
