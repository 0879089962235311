#!/usr/bin/env bash
# Installs what the machine lacks (Mono and Xvfb), builds everything and runs all tests under Mono
# against the SQL Server stand-in, on a fresh copy of its sample data; starts and stops the stand-in
# and Xvfb itself.
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-devel libmono-system-windows-forms4.0-cil xvfb xauth"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $packages >/dev/null
fi
dotnet build Sql2Excel.slnx
data=$(mktemp -d)
cp stubs/SqlServer/data/*.sql "$data"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$data" &
server=$!
trap 'kill $server; rm -rf "$data"' EXIT
for _ in $(seq 100); do (: </dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test Sql2Excel.slnx --no-build --blame-hang-timeout 5m
