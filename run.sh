#!/bin/bash
# Builds the site and starts it with its stand-ins: slapd for the Windows domain, the SQL Server
# stand-in in stubs/SqlServer, then Mono's FastCGI server behind nginx.
# "bash run.sh test" then runs the tests against them and stops them.
set -e
cd "$(dirname "$0")"
stop() { for f in run/*.pid; do kill "$(cat "$f")" 2>/dev/null || true; done; sleep 1; }
[ -d run ] && stop
rm -rf run && mkdir -p run/ldap
dotnet build -nologo -v q src
dotnet build -nologo -v q stubs/SqlServer
slapadd -f stubs/slapd.conf -l stubs/users.ldif
slapd -f stubs/slapd.conf -h ldap://localhost:389/
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe src/Users.sql stubs/users.tsv > run/sqlserver.log 2>&1 &
echo $! > run/sqlserver.pid
# Mono's directory client may throw on its reader thread when a finalizer closes a connection: this copy
# of the FastCGI server keeps the legacy policy, under which that thread ends and the server goes on.
cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe run/
sed 's|</configuration>|<runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime>&|' \
  /usr/lib/mono/4.5/fastcgi-mono-server4.exe.config > run/fastcgi-mono-server4.exe.config
mono run/fastcgi-mono-server4.exe /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
cat > run/nginx.conf <<EOF
pid nginx.pid;
events {}
http {
  access_log off;
  server {
    listen 8080;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
EOF
nginx -p "$PWD/run/" -c nginx.conf -e error.log
for i in $(seq 60); do curl -sf -o /dev/null http://localhost:8080/Login.aspx && break; sleep 1; done
if [ "$1" = test ]; then
  trap stop EXIT
  dotnet build -nologo -v q tests
  mono "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')"xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll
else
  echo 'Site: http://localhost:8080/Login.aspx - sign in as localhost\uid=woof with password growl'
fi
