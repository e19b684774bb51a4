#!/bin/bash
# Starts the stand-in for BrineRia's web services (stubs/WebServer, see WebServer.vb): points
# vendor.example, www.vendor.example, apikeys.example and clients3.google.com at 127.0.0.1, makes
# a certificate for them that Mono trusts, writes the default data files and starts the server
# in the background on 127.0.0.1:443. Needs root, openssl, mono and a built WebServer.exe.
# When a built BrineRia.exe is found (BRINERIA_EXE), it then writes the ApiKeyEncoded that this
# machine decrypts into the program's user.config (stubs/WebServer/WebServer.vb, WriteCipher).
#   BRINERIA_STUB_DIR  data folder (default /tmp/brineria-webserver): version.json, keys.txt,
#                      reportkey.txt, reports/, server.pfx, server.log, server.pid
set -e
here="$(cd "$(dirname "$0")" && pwd)"
dir="${BRINERIA_STUB_DIR:-/tmp/brineria-webserver}"
exe="${BRINERIA_EXE:-$here/../src/bin/Debug/net48/BrineRia.exe}"
hosts="vendor.example www.vendor.example apikeys.example clients3.google.com"
mkdir -p "$dir/reports"

for h in $hosts; do
    grep -qE "^127\.0\.0\.1[[:space:]]+$h\$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts
done

crt=/usr/local/share/ca-certificates/brineria-standin.crt
if [ ! -f "$dir/server.pfx" ] || [ ! -f "$crt" ] || ! cmp -s "$dir/server.crt" "$crt"; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=vendor.example" \
        -addext "subjectAltName=$(echo $hosts | sed 's/\([^ ]*\)/DNS:\1/g; s/ /,/g')" \
        -keyout "$dir/server.key" -out "$dir/server.crt" 2>/dev/null
    # Mono's TLS library reads a PFX only with the older 3DES/SHA-1 protection.
    openssl pkcs12 -export -in "$dir/server.crt" -inkey "$dir/server.key" \
        -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 \
        -out "$dir/server.pfx" -passout pass:standin
    cp "$dir/server.crt" "$crt"
    # The system bundle for curl, and cert-sync copies it into Mono's own store.
    update-ca-certificates >/dev/null 2>&1
    cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null
fi

[ -f "$dir/keys.txt" ] || echo "WhisperWSSKey1=standin-app-secret-1" > "$dir/keys.txt"
[ -f "$dir/reportkey.txt" ] || echo "standin-report-key-1" > "$dir/reportkey.txt"
[ -f "$dir/version.json" ] ||
    echo '{"version":"1.0.0","downloadUrl":"https://vendor.example/brineria/download","mandatory":false}' > "$dir/version.json"

if [ -f "$dir/server.pid" ] && kill -0 "$(cat "$dir/server.pid")" 2>/dev/null; then
    kill "$(cat "$dir/server.pid")"
    sleep 1
fi
nohup mono "$here/WebServer/bin/Debug/net48/WebServer.exe" serve "$dir" >> "$dir/server.log" 2>&1 &
echo $! > "$dir/server.pid"
for i in $(seq 50); do
    curl -sf -o /dev/null https://clients3.google.com/generate_204 && break
    sleep 0.2
done
curl -sf -o /dev/null https://clients3.google.com/generate_204 || { echo "stand-in web server did not start, see $dir/server.log" >&2; exit 1; }
echo "stand-in web server running (pid $(cat "$dir/server.pid")), data in $dir"

if [ -f "$exe" ]; then
    # As the program runs: its Data\ paths need MONO_IOMAP.
    MONO_IOMAP=all mono "$here/WebServer/bin/Debug/net48/WebServer.exe" cipher "$dir" "$exe"
fi
