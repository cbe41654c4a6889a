#!/usr/bin/env bash
# Stand-in for S3-compatible storage (S3/JalvitoS3ClientC.vb and JalvitoS3MultiClientC.vb): the moto
# server this machine carries (python3 -m moto.server), on a free port of 127.0.0.1. The S3 client
# always speaks https, so moto gets a certificate made here for 127.0.0.1, added to STATE/ca.pem,
# the CA file that the stand-in server (stubs/Server, started first with --state STATE) wrote and
# SSL_CERT_FILE names. STATE/env gets S3_ENDPOINT=127.0.0.1:<port>. Any access key and secret pass;
# buckets are made with a PUT (the client's own MinioClient.MakeBucketAsync, or curl -X PUT). Runs
# until stopped; objects live as long as it runs.
set -euo pipefail
state=${1:?usage: stubs/moto.sh STATE}
[ -s "$state/env" ] || { echo "start the stand-in server with --state $state first" >&2; exit 1; }
port=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
openssl req -x509 -newkey ec -pkeyopt ec_paramgen_curve:prime256v1 -nodes -days 30 -subj /CN=127.0.0.1 \
    -addext subjectAltName=IP:127.0.0.1,DNS:localhost -keyout "$state/s3.key" -out "$state/s3.pem" 2>/dev/null
cat "$state/s3.pem" >>"$state/ca.pem"
echo "S3_ENDPOINT=127.0.0.1:$port" >>"$state/env"
exec python3 -m moto.server -H 127.0.0.1 -p "$port" -c "$state/s3.pem" -k "$state/s3.key"
