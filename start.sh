#!/usr/bin/env bash
# Starts Program: installs what is missing, builds, starts the stand-ins (PostgreSQL with the
# bank's databases from stubs/db, the TDS stand-in on 127.0.0.1:14330, the counterparties that
# answer the message queues, the card authorizer on 127.0.0.1:9101) and then the host (a
# patched xsp4 on 127.0.0.1:8080 serving / = part 006, /DepCtaRM = part 007, /Cumple = part 002,
# /GanasGanas = part 001), with the
# counterparties' services on 127.0.0.1:8090, the mail server on 127.0.0.1:2525, the directory
# (slapd) on 127.0.0.1:3890 and a display (Xvfb :99). Stop it with ./stop.sh.
set -eu
cd "$(dirname "$0")"
root=$PWD
export DEBIAN_FRONTEND=noninteractive LANG=C.UTF-8
need=""
command -v mono >/dev/null || need="$need mono-complete"
[ -e /usr/lib/mono/4.5/xsp4.exe ] || need="$need mono-xsp4"
[ -e /usr/lib/mono/gac/Mono.Cecil/0.11.0.0__0738eb9f132ed756/Mono.Cecil.dll ] || need="$need libmono-cecil-private-cil"
command -v pg_ctlcluster >/dev/null || need="$need postgresql"
command -v Xvfb >/dev/null || need="$need xvfb"
if ! [ -x /usr/sbin/slapd ]; then
    echo "slapd slapd/no_configuration boolean true" | debconf-set-selections
    need="$need slapd"
fi
dpkg -s libsasl2-modules >/dev/null 2>&1 || need="$need libsasl2-modules"
if [ -n "$need" ]; then
    apt-get update -qq && apt-get install -y -qq $need >/dev/null
fi
mkdir -p run/logs run/pids
dotnet build -nologo -v q Program.slnx

# PostgreSQL: started if it is not running, and each bank database (a schema) loaded anew.
pgversion=$(ls /etc/postgresql | sort -V | tail -1)
if ! pg_lsclusters -h | grep -q online; then
    pg_ctlcluster "$pgversion" main start
    echo "$pgversion" > run/pids/postgresql
fi
su postgres -c "psql -q -c \"do \\\$\\\$ begin if not exists (select from pg_roles where rolname = 'program') then create role program login superuser password 'program'; end if; end \\\$\\\$;\""
su postgres -c "psql -tAc \"select 1 from pg_database where datname = 'program'\"" | grep -q 1 || su postgres -c "createdb -O program program"
for f in stubs/db/*.sql; do
    PGPASSWORD=program PGOPTIONS='-c client_min_messages=warning' psql -h 127.0.0.1 -U program -d program -q -v ON_ERROR_STOP=1 -f "$f"
done

# The TDS stand-in for SQL Server, Sybase ASE and Oracle.
TDS_POSTGRES="Host=127.0.0.1;Port=5432;Username=program;Password=program;Database=program" \
    nohup dotnet stubs/TdsServer/bin/Debug/TdsServer.dll 14330 > run/logs/tds.log 2>&1 &
echo $! > run/pids/tds
for i in $(seq 1 30); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.5; done
[ -x run/xsp4/xsp4 ] || stubs/xsp4/build-xsp4.sh "$root/run/xsp4"

# The counterparties that answer the bank's message queues (schema mq).
nohup dotnet stubs/MqCounterparties/bin/Debug/MqCounterparties.dll > run/logs/mq.log 2>&1 &
echo $! > run/pids/mq

# The card authorizer that wsVISA reaches over a socket, on 127.0.0.1:9101.
nohup dotnet stubs/CardAuthorizer/bin/Debug/CardAuthorizer.dll 9101 > run/logs/authorizer.log 2>&1 &
echo $! > run/pids/authorizer

# The bank's mail server, on 127.0.0.1:2525; each message it takes is kept in run/mail.
nohup dotnet stubs/SmtpServer/bin/Debug/SmtpServer.dll 2525 "$root/run/mail" > run/logs/smtp.log 2>&1 &
echo $! > run/pids/smtp

# The LDAP stand-in: slapd on 127.0.0.1:3890, its database made anew from stubs/ldap/seed.ldif
# under run/ldap, and the bind-name front on 127.0.0.1:3891 that clsLDAP reaches.
rm -rf run/ldap && mkdir -p run/ldap/db
sed "s|@RUN@|$root/run/ldap|g" stubs/ldap/slapd.conf > run/ldap/slapd.conf
/usr/sbin/slapadd -q -f run/ldap/slapd.conf -l stubs/ldap/seed.ldif
nohup /usr/sbin/slapd -f run/ldap/slapd.conf -h ldap://127.0.0.1:3890/ -d stats > run/logs/ldap.log 2>&1 &
echo $! > run/pids/ldap
nohup dotnet stubs/ldap/LdapFront/bin/Debug/LdapFront.dll 3891 3890 > run/logs/ldapfront.log 2>&1 &
echo $! > run/pids/ldapfront

# A display for part 004, whose connections set the mouse cursor (System.Windows.Forms).
nohup Xvfb :99 -nolisten tcp > run/logs/xvfb.log 2>&1 &
echo $! > run/pids/xvfb
export DISPLAY=:99

# The ASP.NET application domain loads the patched xsp4 from the site's own bin/.
sites="/:$root/006_wspagosenlinea/src,/DepCtaRM:$root/007_wsTALLETRADepCtaRM/src,/Cumple:$root/002_NotificacionesCumpleaeros/src"
sites="$sites,/GanasGanas:$root/001_wsGanasGanas/src"
for site in 006_wspagosenlinea/src 007_wsTALLETRADepCtaRM/src 002_NotificacionesCumpleaeros/src 001_wsGanasGanas/src stubs/services; do
    cp run/xsp4/xsp4.exe run/xsp4/XspTlsStub.dll "$site/bin/"
done

# Part 002 saves each captcha image it draws in its site's captcha folder.
mkdir -p 002_NotificacionesCumpleaeros/src/captcha

# The counterparties' services (stubs/services) on 127.0.0.1:8090.
nohup mono run/xsp4/xsp4.exe --address 127.0.0.1 --port 8090 --applications "/:$root/stubs/services" --nonstop > run/logs/services.log 2>&1 &
echo $! > run/pids/services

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
