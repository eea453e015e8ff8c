#!/usr/bin/env bash
# Starts the setup program on the sample data of stubs/sample with the stand-ins' settings, from
# the exe's folder; arguments are passed on (-b for batch mode). The sample is copied beside the
# exe on the first start, so the program's changes stay out of the repository.
set -e
here=$(cd "$(dirname "$0")" && pwd)
out=$here/src/bin/Debug/net48
[ -f "$out/WindowsApplication1.exe" ] || dotnet build "$here/src/WindowsApplication1.vbproj" >&2
[ -d "$out/sample" ] || cp -r "$here/stubs/sample" "$out/sample"
cd "$out"
COMPUTERNAME=SRV1 USERDNSDOMAIN=example.local \
ADS_DIRECTORY="$out/sample/directory.ldif" EXCHANGE_STORE="$out/sample/store" \
COMPLUS_CATALOG="$out/sample/complus.xml" PATH="$here/stubs/browser:$PATH" MONO_IOMAP=all \
exec mono WindowsApplication1.exe "$@"
