#!/bin/bash
# The start with the stand-ins: builds the updater into a fresh folder, serves it a mirror
# (python3 -m http.server) with a new version and the support API stand-in, runs it once and
# prints what it did.
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
bash "$stubs/setup.sh"
work=$(mktemp -d)
app=$work/app
mirror=$work/mirror/galmelioupdater
dotnet build "$stubs/../src" -o "$app" -nologo -v q
cp "$stubs/install.bat" "$stubs/handle.exe" "$app"
mkdir -p "$mirror" "$work/package"
echo "<version>$(date +%Y%m%d%H%M%S)</version>" > "$mirror/version.xml"
cp "$stubs/install.bat" "$work/package"
: > "$work/package/GalmelioUpdater.Service.exe"
(cd "$work/package" && python3 -m zipfile -c "$mirror/GalmelioActualizador.zip" *)
openssl req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=support.example \
  -addext subjectAltName=DNS:support.example -keyout "$work/key.pem" -out "$work/cert.pem" 2>/dev/null
python3 -m http.server --bind 127.0.0.1 -d "$work/mirror" 8765 >/dev/null 2>&1 & mirror_pid=$!
python3 "$stubs/support.py" "$work/cert.pem" "$work/key.pem" > "$work/support.txt" & support_pid=$!
trap 'kill $mirror_pid $support_pid' EXIT
echo "http://127.0.0.1:8765/" > "$app/root_urls.dat"
sleep 1
(cd "$app" && SSL_CERT_FILE="$work/cert.pem" ./AutoUpdate)
cd "$app"
echo "== services.txt"; cat services.txt
echo "== install.bat, lines 9-10"; sed -n 9,10p install.bat
echo "== appstate"; cat appstate
echo "== log"; cat auto_update_log_*; echo
echo "== support API received"; cat "$work/support.txt"
