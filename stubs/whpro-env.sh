#!/usr/bin/env bash
# Stand-in for an installed Warehouse Pro: writes its install folder with the App.config that
# Telbebex.Setup.Configuration reads and the files the parts look for there, and sets Mono's registry value
# HKLM\Software\Telbebex\Warehouse Pro "Install Path" to it, which WarehousePro.Init looks up.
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
# What the parts read in the install folder, as an installer leaves it: the program itself (a blank placeholder: 037
# installs its report template only beside it), its Bulgarian dictionary in its plainest form, holding the labels that
# 007 relabels (kept when present, as a reinstall keeps it), and the Documents and UsersReports folders that 007 and
# 037 write their layouts into.
mkdir -p "$W/Resources" "$W/Documents" "$W/UsersReports"
[ -f "$W/Telbebex Warehouse.exe" ] || : > "$W/Telbebex Warehouse.exe"
[ -f "$W/Resources/Dictionary.bg.xml" ] || cat > "$W/Resources/Dictionary.bg.xml" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<root>
<value>Партньорът се използва често, подрежда се преди другите</value>
<value>Партньорът се използва</value>
<value>Банкова ДДС сметка</value>
<value>Карта №</value>
<value>Клиент</value>
<value>Доставчик</value>
<value>Тип</value>
<value>IBAN</value>
</root>
XML
# Mono keeps HKEY_LOCAL_MACHINE in /etc/mono/registry/LocalMachine: one folder per key (lower case), values in values.xml.
K="/etc/mono/registry/LocalMachine/software/telbebex/warehouse pro"
mkdir -p "$K"
esc=$(printf '%s' "$W" | sed -e 's/&/\&amp;/g' -e 's/</\&lt;/g' -e 's/>/\&gt;/g')
printf '<values>\n<value name="Install Path"\ntype="string">%s</value>\n</values>\n' "$esc" > "$K/values.xml"
echo "Warehouse Pro install folder $W (App.config, Resources, Documents, UsersReports), registry HKLM\\Software\\Telbebex\\Warehouse Pro \"Install Path\" set"
