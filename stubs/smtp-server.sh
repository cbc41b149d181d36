#!/usr/bin/env bash
# Local SMTP server for trying and testing the senders: Debian's python3-aiosmtpd, a real SMTP
# server, storing each message it receives in a Maildir (handler aiosmtpd.handlers.Mailbox) and
# offering STARTTLS with a self-signed certificate for localhost and 127.0.0.1, which is made once
# and added to the system's trusted certificates.
# Usage: stubs/smtp-server.sh start|stop
# Settings: SMTP_PORT (default 2525); SMTP_DIR (default /tmp/sendemail-smtp) holds the Maildir
# (SMTP_DIR/Maildir), the server's output (server.log), its pid and the certificate.
set -eu
port=${SMTP_PORT:-2525}
dir=${SMTP_DIR:-/tmp/sendemail-smtp}
mkdir -p "$dir"

case "${1:-}" in
start)
    if [ -f "$dir/server.pid" ] && kill -0 "$(cat "$dir/server.pid")" 2>/dev/null; then echo "already running"; exit 0; fi
    if [ ! -f "$dir/cert.pem" ]; then
        openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
            -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
            -keyout "$dir/key.pem" -out "$dir/cert.pem" 2>/dev/null
        cp "$dir/cert.pem" /usr/local/share/ca-certificates/sendemail-smtp.crt
        update-ca-certificates >/dev/null
    fi
    setsid /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$port" -c aiosmtpd.handlers.Mailbox \
        --tlscert "$dir/cert.pem" --tlskey "$dir/key.pem" --no-requiretls "$dir/Maildir" \
        </dev/null >"$dir/server.log" 2>&1 &
    echo $! >"$dir/server.pid"
    for _ in $(seq 50); do
        (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && { echo "SMTP server on 127.0.0.1:$port, Maildir $dir/Maildir"; exit 0; }
        sleep 0.2
    done
    cat "$dir/server.log"; exit 1 ;;
stop)
    [ -f "$dir/server.pid" ] && kill "$(cat "$dir/server.pid")" 2>/dev/null || true
    rm -f "$dir/server.pid" ;;
*)
    echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
