#!/bin/bash
# Stand-in for the service's installer (not here): writes what cLogin reads, the registry value
# InstallLocation in Mono's registry (LocalMachine) and <InstallLocation>Shared/ShopwareServiceLogin.ini
# with database, user, password (empty) and Mandant.
# Usage: bash stubs/service-setup.sh DBNAME [MANDANT] [INSTALLDIR, default: the service's build folder]
set -euo pipefail
DB=${1:?usage: service-setup.sh DBNAME [MANDANT] [INSTALLDIR]}
MANDANT=${2:-1}
DIR=$(realpath -m "${3:-$(dirname "$0")/../Meltedor.ShopwareService/src/bin/Debug}")/
mkdir -p "${DIR}Shared"
printf '[ShopwareServiceLogin]\r\n; Datenbank, Benutzer, Passwort, Mandant\r\n%s\r\n%s\r\n\r\n%s\r\n' "$DB" "$(id -un)" "$MANDANT" > "${DIR}Shared/ShopwareServiceLogin.ini"
csharp -e 'Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\5E4E189CDCA78B14FA3C944AF2EDE748\InstallProperties").SetValue("InstallLocation", "'"$DIR"'");'
echo "service login: ${DIR}Shared/ShopwareServiceLogin.ini -> $DB, Mandant $MANDANT"
