#!/usr/bin/env bash
# Starts DDRegistration as it runs at a customer's, on this machine: the SQL Server stand-in,
# ConnSettings.xml written by part 001's installer, the Directum stand-in beside the program.
# Usage: bash 004_DDRegistration/example/start.sh [server version, default 9.0]
# Settings: DD_PORT (14330), DD_DATA (/tmp/ddregistration-sql), DD_DATABASE (directum),
#           DD_LOGIN (sa), DD_PASSWORD (Secret1!)
set -euo pipefail
cd "$(dirname "$0")/../.."
port=${DD_PORT:-14330}
data=${DD_DATA:-/tmp/ddregistration-sql}
database=${DD_DATABASE:-directum}
login=${DD_LOGIN:-sa}
password=${DD_PASSWORD:-Secret1!}
bin=$PWD/004_DDRegistration/src/bin/Debug/net48

dotnet build -v q -nologo Backend.slnx >/dev/null
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll --port "$port" --data "$data" \
  --login "$login" --password "$password" --schema "$bin"/Schema.sql --version "${1:-9.0}" &
standin=$!
trap 'kill $standin' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null; do sleep 0.2; done

mono 001_ClassLibraryInstall/example/bin/Debug/net48/InstallerHost.exe SERVERNAME=127.0.0.1,"$port" \
  BASENAME="$database" TRASTCONN=FALSE NAMETARGETDIR="$bin"/
cp stubs/SBLogon/bin/Debug/net48/SBLogon.dll "$bin"/
mono "$bin"/DDRegistration.exe "$login" "$password"
