#!/usr/bin/env bash
# Starts Program: installs what is missing, builds, starts the stand-ins and then the host
# (a patched xsp4 on 127.0.0.1:8080 serving / = part 006). Stop it with ./stop.sh.
set -eu
cd "$(dirname "$0")"
root=$PWD
export DEBIAN_FRONTEND=noninteractive LANG=C.UTF-8
need=""
command -v mono >/dev/null || need="$need mono-complete"
[ -e /usr/lib/mono/4.5/xsp4.exe ] || need="$need mono-xsp4"
[ -e /usr/lib/mono/gac/Mono.Cecil/0.11.0.0__0738eb9f132ed756/Mono.Cecil.dll ] || need="$need libmono-cecil-private-cil"
if [ -n "$need" ]; then
    apt-get update -qq && apt-get install -y -qq $need >/dev/null
fi
mkdir -p run/logs run/pids
dotnet build -nologo -v q Program.slnx
[ -x run/xsp4/xsp4 ] || stubs/xsp4/build-xsp4.sh "$root/run/xsp4"

# The ASP.NET application domain loads the patched xsp4 from the site's own bin/.
sites="/:$root/006_wspagosenlinea/src"
for site in 006_wspagosenlinea/src; do
    cp run/xsp4/xsp4.exe run/xsp4/XspTlsStub.dll "$site/bin/"
done

# The host runs in the checkout, so the relative log paths of Web.config land in run/logs.
PATH="$root/stubs/vbnc:$PATH" nohup mono run/xsp4/xsp4.exe --address 127.0.0.1 --port 8080 \
    --applications "$sites" --nonstop > run/logs/xsp4.log 2>&1 &
echo $! > run/pids/xsp4
for i in $(seq 1 60); do
    if curl -s -o /dev/null "http://127.0.0.1:8080/WebService1.asmx?wsdl"; then
        echo "Program is running on http://127.0.0.1:8080/"
        exit 0
    fi
    sleep 1
done
echo "the host did not start; see run/logs/xsp4.log" >&2
exit 1
