#!/usr/bin/env bash
# Brings up the stand-ins and runs ElnoTix against them: "bash stubs/run.sh test" runs the tests,
# "bash stubs/run.sh player" starts the player. It installs what is missing (Debian packages,
# NuGet restore), seeds the FTP tree and loads the database afresh, then starts MariaDB, the FTP
# server (pyftpdlib on 127.0.0.1:21) and the database web API's stand-in (stubs/DbApi).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
API_URL=http://127.0.0.1:5080/ API_PASSWORD=elnotix-api FTP_ROOT="$PWD/.run/ftp"

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
command -v mariadbd >/dev/null || [ -x /usr/sbin/mariadbd ] || need+=(mariadb-server)
/usr/bin/python3 -c 'import pyftpdlib' 2>/dev/null || need+=(python3-pyftpdlib)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
fi

# The FTP tree of the test player: RemotePath /public_html/players, PlayerID 1.
rm -rf .run && mkdir -p "$FTP_ROOT/public_html/players/1/files" "$FTP_ROOT/public_html/players/1/thumbnail"
files="$FTP_ROOT/public_html/players/1/files"
cat > "$files/playlist.xml" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<Playlist>
  <Name>Shop window</Name>
  <Medias>
    <Media><MediaID>1</MediaID><Title>Welcome</Title><Type>video</Type><Duration>10</Duration><Position>1</Position><Source>welcome.mp4</Source></Media>
    <Media><MediaID>2</MediaID><Title>Offers</Title><Type>video</Type><Duration>10</Duration><Position>2</Position><Source>offers.mp4</Source></Media>
    <Media><MediaID>3</MediaID><Title>Retired</Title><Type>video</Type><Duration>10</Duration><Position>3</Position><Source>retired.mp4</Source></Media>
  </Medias>
</Playlist>
XML
echo "placeholder video: welcome" > "$files/welcome.mp4"
echo "placeholder video: offers" > "$files/offers.mp4"

service mariadb start
mysql < stubs/DbApi/schema.sql

pkill -f 'pyftpdlib -i 127.0.0.1' || true
pkill -f 'DbApi.dll' || true
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -w -d "$FTP_ROOT" -u elnotix -P elnotix > .run/ftp.log 2>&1 &
dotnet build stubs/DbApi -v q -nologo
dotnet stubs/DbApi/bin/Debug/net10.0/DbApi.dll "$API_URL" "$API_PASSWORD" \
  "Server=127.0.0.1;User ID=elnotix;Password=elnotix;Database=elnotix;AllowUserVariables=True" > .run/dbapi.log 2>&1 &
trap 'pkill -f "pyftpdlib -i 127.0.0.1" || true; pkill -f DbApi.dll || true' EXIT
for port in 21 5080; do
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done

case "${1:-test}" in
  test)
    export ELNOTIX_FTP_ROOT="$FTP_ROOT"
    xvfb-run -a dotnet test tests/ElnoTix.Tests -nologo ;;
  player)
    dotnet build src -v q -nologo
    sed -i -e "s#https://db1.example#$API_URL#" -e "s#YOUR_API_PASSWORD#$API_PASSWORD#" src/bin/Debug/net48/ElnoTix.exe.config
    if [ -n "${DISPLAY:-}" ]; then mono src/bin/Debug/net48/ElnoTix.exe; else xvfb-run -a mono src/bin/Debug/net48/ElnoTix.exe; fi ;;
esac
