#!/usr/bin/env bash
# Builds a copy of Debian's xsp4 (package mono-xsp4) that starts on Mono 6.8: Debian's own fails
# with a TypeLoadException on the Mono.Security.Protocol.Tls types that Mono 6 removed.
# Usage: build-xsp4.sh OUTDIR   (OUTDIR/xsp4 is then the command to run)
set -eu
here=$(cd "$(dirname "$0")" && pwd)
out=${1:?usage: build-xsp4.sh OUTDIR}
mkdir -p "$out"
dotnet build -nologo -v q "$here/tls/XspTlsStub.vbproj" -o "$out" >/dev/null
dotnet build -nologo -v q "$here/patch/PatchXsp4.vbproj" -o "$here/patch/bin/out" >/dev/null
mono "$here/patch/bin/out/PatchXsp4.exe" /usr/lib/mono/4.5/xsp4.exe "$out/xsp4.exe"
printf '#!/bin/sh\nexec /usr/bin/mono $MONO_OPTIONS "%s/xsp4.exe" "$@"\n' "$out" > "$out/xsp4"
chmod +x "$out/xsp4"
