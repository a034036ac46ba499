# Stand-in set-up for the directory stand-in (RadioDirectories.exe): points the directories' host names at 127.0.0.1 in /etc/hosts,
# makes a certificate authority and a server certificate for radio-browser's HTTPS at run time and has Mono trust that authority.
# Needs root and openssl; running it again changes nothing. The certificates go to /var/tmp/ts-radiodirectories, where the stand-in looks.
set -eu
DIR=/var/tmp/ts-radiodirectories
HOSTS="opml.radiotime.com api.shoutcast.com yp.shoutcast.com all.api.radio-browser.info"
grep -q "all.api.radio-browser.info" /etc/hosts || echo "127.0.0.1 $HOSTS" >> /etc/hosts
mkdir -p "$DIR"
cd "$DIR"
if [ ! -f server.pfx ] || ! openssl x509 -checkend 86400 -noout -in server.crt >/dev/null; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=Radio directory stand-in CA" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout ca.key -out ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=all.api.radio-browser.info" -keyout server.key -out server.csr 2>/dev/null
  printf 'subjectAltName=DNS:all.api.radio-browser.info,DNS:*.api.radio-browser.info\nextendedKeyUsage=serverAuth\nbasicConstraints=CA:FALSE\n' > server.ext
  openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 30 -extfile server.ext -out server.crt 2>/dev/null
  # Mono reads PKCS#12 with the older SHA1/3DES encryption only
  openssl pkcs12 -export -in server.crt -inkey server.key -passout pass: \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out server.pfx
fi
cert-sync --quiet ca.crt
