#!/usr/bin/env bash
# Starts the stand-ins for the company's web hosts (stubs/webhost/server.py, HTTPS on 127.0.0.1:443) and for
# SMTP (stubs/smtp/sink.py, 127.0.0.1:2525; 2526 is left closed as a refusing primary), then runs every
# stubs/*/setup.sh. Run as root: it adds the names of stubs/webhost/hosts.txt to /etc/hosts as 127.0.0.1, makes
# a local CA and a certificate for those names, and makes the system and Mono trust the CA. Idempotent: what is
# made or running already is kept. Generated files live in stubs/*/run/ (not in git). Stop with stubs/stop.sh.
set -euo pipefail
S="$(cd "$(dirname "$0")" && pwd)"
W="$S/webhost"; RUN="$W/run"; SMTP="$S/smtp/run"
mkdir -p "$RUN/static/pe/bbpos" "$SMTP/mail"
mapfile -t NAMES < <(sed 's/#.*//; s/[[:space:]]//g; /^$/d' "$W/hosts.txt")

# 1. The names point at this machine (and nowhere else: a line sending one elsewhere stops the start).
for n in "${NAMES[@]}"; do
  ! grep -qE "^[[:space:]]*[0-9a-fA-F:.]+[[:space:]](.*[[:space:]])?${n//./\\.}([[:space:]]|$)" <(grep -v '^127\.0\.0\.1[[:space:]]' /etc/hosts) \
    || { echo "/etc/hosts sends $n to another address; remove that line first" >&2; exit 1; }
  grep -qE "^127\.0\.0\.1[[:space:]](.*[[:space:]])?${n//./\\.}([[:space:]]|$)" /etc/hosts || echo "127.0.0.1 $n" >> /etc/hosts
done

# 2. A local CA and one certificate for every name (and localhost / 127.0.0.1).
restart=""
if [ ! -s "$RUN/ca.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Belvilix stand-in CA $(date +%Y%m%d%H%M%S)" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout "$RUN/ca.key" -out "$RUN/ca.crt" 2>/dev/null
  rm -f "$RUN/server.crt"
fi
SAN="DNS:localhost,IP:127.0.0.1$(printf ',DNS:%s' "${NAMES[@]}")"
if [ ! -s "$RUN/server.crt" ] || [ "$(cat "$RUN/server.san" 2>/dev/null)" != "$SAN" ]; then
  openssl req -newkey rsa:2048 -nodes -subj "/CN=cdn.belvilix.com" -keyout "$RUN/server.key" -out "$RUN/server.csr" 2>/dev/null
  printf 'subjectAltName=%s\nbasicConstraints=CA:FALSE\nkeyUsage=critical,digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n' "$SAN" > "$RUN/server.ext"
  openssl x509 -req -in "$RUN/server.csr" -CA "$RUN/ca.crt" -CAkey "$RUN/ca.key" -CAcreateserial -days 825 -sha256 \
    -extfile "$RUN/server.ext" -out "$RUN/server.crt" 2>/dev/null
  echo "$SAN" > "$RUN/server.san"
  restart=1
fi

# 3. Trust it: the system bundle, then Mono's machine store from that whole bundle (cert-sync
#    makes the store equal to the file it is given). The CA's name carries its date: cert-sync files by name.
if ! cmp -s "$RUN/ca.crt" /usr/local/share/ca-certificates/belvilix-standin-ca.crt; then
  cp "$RUN/ca.crt" /usr/local/share/ca-certificates/belvilix-standin-ca.crt
  update-ca-certificates >/dev/null 2>&1
fi
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null

# 4. CDN content made at start: the BBPOS certificate with the password modUpdater.vb uses, and the stand-in program.
if [ ! -s "$RUN/static/pe/bbpos/localemv.pfx" ]; then
  PFX_PASS="$(sed -n 's/.*Const PFX As String = "\(.*\)".*/\1/p' "$S/../Updater/src/modUpdater.vb")"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost" -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
    -keyout "$RUN/localemv.key" -out "$RUN/localemv.crt" 2>/dev/null
  openssl pkcs12 -export -inkey "$RUN/localemv.key" -in "$RUN/localemv.crt" -name localemv -passout "pass:$PFX_PASS" \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out "$RUN/static/pe/bbpos/localemv.pfx"
fi
[ "$RUN/program.exe" -nt "$W/data/program.cs" ] || mcs -nologo -out:"$RUN/program.exe" "$W/data/program.cs"

# 5. Start the two servers (not twice) and wait until they answer.
running() { local pid; pid="$(cat "$1" 2>/dev/null)" && kill -0 "$pid" 2>/dev/null && grep -q "$2" "/proc/$pid/cmdline"; }
[ -z "$restart" ] || bash "$S/stop.sh"
running "$RUN/webhost.pid" webhost/server.py || (setsid nohup python3 "$W/server.py" >>"$RUN/webhost.log" 2>&1 </dev/null &)
running "$SMTP/sink.pid" smtp/sink.py || (setsid nohup python3 "$S/smtp/sink.py" >>"$SMTP/sink.log" 2>&1 </dev/null &)
python3 - "$RUN/ca.crt" <<'PY' || { echo "see $RUN/webhost.log and $SMTP/sink.log" >&2; exit 1; }
import socket, ssl, sys, time, urllib.error, urllib.request
web = urllib.request.build_opener(urllib.request.ProxyHandler({}),  # by name, through /etc/hosts, with the CA
                                  urllib.request.HTTPSHandler(context=ssl.create_default_context(cafile=sys.argv[1])))
for _ in range(50):
    try:
        try:
            web.open('https://cdn.belvilix.com/', timeout=2)
        except urllib.error.HTTPError:
            pass
        with socket.create_connection(('127.0.0.1', 2525), 2) as s:
            if s.recv(3) == b'220':
                sys.exit(0)
    except OSError:
        time.sleep(0.2)
sys.exit('stand-ins did not answer')
PY
echo "stand-ins up: ${#NAMES[@]} host names on 127.0.0.1:443 (stubs/webhost), SMTP sink on 127.0.0.1:2525 (stubs/smtp)"

# 6. Other stand-ins' setup scripts.
for f in "$S"/*/setup.sh; do
  [ -f "$f" ] && bash "$f"
done
exit 0
