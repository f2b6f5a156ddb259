#!/bin/bash
# Starts the cloud storage servers at the addresses that web/web.config gives, or reuses them when they already
# answer:
# - BoxAPIURL (and the Box and Dropbox URLs beside it): the Box and Dropbox stand-in (stubs/CloudServer);
# - AmazonS3URL (and DORLEMEXAmazonURL): moto's S3 server, a local S3, with the DORLEMEXAmazonBuckets made in it.
set -euo pipefail
cd "$(dirname "$0")/.."
setting() { grep -oP "key=\"$1\" value=\"\K[^\"]+" web/web.config; }
CLOUD=$(setting BoxAPIURL | grep -oP '^https?://[^/]+/')
S3=$(setting AmazonS3URL)
mkdir -p .data

if ! curl -s -o /dev/null "$CLOUD"; then
    dotnet build stubs/CloudServer/CloudServer.vbproj -v q -nologo >/dev/null
    setsid mono stubs/CloudServer/bin/Debug/net48/CloudServer.exe "$CLOUD" </dev/null >.data/cloud.log 2>&1 &
    for _ in $(seq 40); do curl -s -o /dev/null "$CLOUD" && break; sleep 0.5; done
fi

if ! curl -s -o /dev/null "$S3"; then
    export PATH="$HOME/.pyenv/shims:$PATH"
    command -v moto_server >/dev/null || python3 -m pip install -q 'moto[server]' || python3 -m pip install -q --break-system-packages 'moto[server]'
    hostport=${S3#*://}
    # moto's S3 app alone: moto_server picks each request's service from its Authorization header as if signed
    # with SigV4, so a SigV2 signature with four "/" in it sent the request to no service (a 500 now and then).
    setsid python3 -c 'import sys, moto.server as m; m.run_simple(sys.argv[1], int(sys.argv[2]), m.create_backend_app("s3"), threaded=True)' \
        "${hostport%:*}" "${hostport##*:}" </dev/null >.data/moto.log 2>&1 &
    for _ in $(seq 60); do curl -s -o /dev/null "$S3" && break; sleep 0.5; done
fi
for bucket in $(setting DORLEMEXAmazonBuckets | tr ',' ' '); do
    curl -s -o /dev/null -X PUT "$S3/$bucket"
done
echo "Cloud storage servers ready: $CLOUD (Box and Dropbox stand-in), $S3 (moto S3)."
