#!/bin/bash
# STAND-IN: test certificates for the stand-in registry service (stubs/EetService), not the registry's own.
# Makes, once per machine, in ${EET_STUB_CERTS:-~/.eet-stub}: a stub CA named like the playground issuer
# ("EET - CA 1 Playground"), two taxpayer certificates with the fixed serial numbers 7E7E0001 and 7E7E0002, the TLS
# certificate of pg.eet.cz and prod.eet.cz, and the reply-signing certificate; then installs them for Mono: the CA as
# trusted (X509Chain and TLS), the taxpayer certificates with their keys in the store that New X509Store() opens.
set -e
dir="${EET_STUB_CERTS:-$HOME/.eet-stub}"
pass=eetstub
[ -f "$dir/installed" ] && exit 0
mkdir -p "$dir" && cd "$dir"
mono_certs="$HOME/.config/.mono"
# Leftovers of an earlier stub CA would break the chains of the new one.
for f in "$mono_certs"/certs/*/* "$mono_certs"/new-certs/*/*; do
    [ -f "$f" ] || continue
    { openssl x509 -in "$f" -noout -issuer 2>/dev/null || openssl x509 -inform der -in "$f" -noout -issuer 2>/dev/null; } \
        | grep -q "Stub EET" && rm -f "$f"
done

openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.pem -days 3650 -subj "/C=CZ/O=Stub EET/CN=EET - CA 1 Playground" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
issue() { # name subject serial extensions
    [ -f "$1.key" ] && key="-key $1.key" || key="-newkey rsa:2048 -nodes -keyout $1.key"
    openssl req -new $key -out "$1.csr" -subj "$2" 2>/dev/null
    printf "$4" > "$1.ext"
    openssl x509 -req -in "$1.csr" -CA ca.pem -CAkey ca.key -set_serial "$3" -days 400 -extfile "$1.ext" -out "$1.pem" 2>/dev/null
    openssl pkcs12 -export -legacy -in "$1.pem" -inkey "$1.key" -out "$1.p12" -passout pass:$pass
}
full() { # privateExponent 256 bytes, exponent1, exponent2 and coefficient 128 bytes each
    local l=($(openssl rsa -in "$1" -traditional -outform der 2>/dev/null | openssl asn1parse -inform der \
        | sed -n 's/.*l= *\([0-9]*\) prim: INTEGER.*/\1/p'))
    [ "${l[3]}" -ge 256 ] && [ "${l[6]}" -ge 128 ] && [ "${l[7]}" -ge 128 ] && [ "${l[8]}" -ge 128 ]
}
# Mono hands a taxpayer key on with its parts padded to full length and drops it if one is shorter: make it again.
for t in taxpayer1 taxpayer2; do
    until openssl genrsa -out $t.key 2048 2>/dev/null && full $t.key; do :; done
done
issue taxpayer1 "/C=CZ/O=Stub EET/CN=CZ1212121218" 0x7E7E0001 "keyUsage=critical,digitalSignature,nonRepudiation\n"
issue taxpayer2 "/C=CZ/O=Stub EET/CN=CZ00000019" 0x7E7E0002 "keyUsage=critical,digitalSignature,nonRepudiation\n"
issue tls "/C=CZ/O=Stub EET/CN=pg.eet.cz" 0x7E7E0010 "subjectAltName=DNS:pg.eet.cz,DNS:prod.eet.cz\nextendedKeyUsage=serverAuth\n"
issue reply "/C=CZ/O=Stub EET/CN=Stub EET reply signing" 0x7E7E0020 "keyUsage=critical,digitalSignature\n"

openssl x509 -in ca.pem -outform der -out ca.cer
certmgr -add -c Trust ca.cer >/dev/null
cert-sync --quiet --user ca.pem
for t in taxpayer1 taxpayer2; do
    openssl x509 -in $t.pem -outform der -out $t.cer
    certmgr -add -c My $t.cer >/dev/null
    certmgr -importKey -c -p $pass My $t.p12 >/dev/null
done
# New X509Store() opens the store "MY", which certmgr refuses to name.
[ -e "$mono_certs/certs/MY" ] || ln -s My "$mono_certs/certs/MY"
touch installed
