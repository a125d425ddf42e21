#!/bin/sh
# Installs what TEDEF needs on this machine and is missing (Debian packages; the NuGet packages come
# with the restore) and builds the whole solution: the library, the web site, the stand-ins in
# stubs/ and the tests.
set -e
cd "$(dirname "$0")"
faltan=""
for p in mono-devel mono-fastcgi-server4 nginx-light postgresql-15 curl; do
    dpkg -s "$p" >/dev/null 2>&1 || faltan="$faltan $p"
done
if [ -n "$faltan" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $faltan
fi
dotnet build TEDEF.slnx
