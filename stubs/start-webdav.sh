#!/bin/bash
# Starts the two WebDAV servers of the file-storage part at the addresses that web/web.config gives, or reuses
# them when they already answer:
# - WebDAVServerURL: the DORLEMEX server's stand-in (stubs/DORLEMEXServer, files in .data/dorlemex/<company>/);
# - MacWebDAVServerURL: Debian's apache2 as its own instance (mod_dav, Digest sign-in for the URL's user and
#   password; config, files and logs in .data/apache/).
set -euo pipefail
cd "$(dirname "$0")/.."
root=$PWD
setting() { grep -oP "key=\"$1\" value=\"\K[^\"]+" web/web.config; }
DORLEMEX_URL=$(setting WebDAVServerURL)
MAC_URL=$(setting MacWebDAVServerURL)

if [ ! -x /usr/sbin/apache2 ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y apache2 curl
fi

# DORLEMEX stand-in
if ! curl -s -o /dev/null "$DORLEMEX_URL"; then
    dotnet build stubs/DORLEMEXServer/DORLEMEXServer.vbproj -v q -nologo >/dev/null
    mkdir -p .data/dorlemex
    setsid mono stubs/DORLEMEXServer/bin/Debug/net48/DORLEMEXServer.exe "$DORLEMEX_URL" .data/dorlemex \
        </dev/null >.data/dorlemex.log 2>&1 &
    for _ in $(seq 40); do curl -s -o /dev/null "$DORLEMEX_URL" && break; sleep 0.5; done
fi

# apache2 with mod_dav behind Digest sign-in: http://user:password@127.0.0.1:port/path/
if ! curl -s -o /dev/null "$MAC_URL"; then
    read -r user password hostport path < <(echo "$MAC_URL" | sed -E 's#^http://([^:]+):([^@]+)@([^/]+)(/.*)$#\1 \2 \3 \4#')
    A=$root/.data/apache
    mkdir -p "$A/dav"
    realm=webdav
    echo "$user:$realm:$(printf '%s' "$user:$realm:$password" | md5sum | cut -d' ' -f1)" >"$A/users.digest"
    runas=""
    if [ "$(id -u)" = 0 ]; then chown -R www-data:www-data "$A/dav"; runas="User www-data
Group www-data"; fi
    M=/usr/lib/apache2/modules
    cat >"$A/httpd.conf" <<CONF
ServerRoot $A
ServerName 127.0.0.1
Listen $hostport
PidFile $A/httpd.pid
ErrorLog $A/error.log
$runas
LoadModule mpm_event_module $M/mod_mpm_event.so
LoadModule authz_core_module $M/mod_authz_core.so
LoadModule authz_user_module $M/mod_authz_user.so
LoadModule authn_core_module $M/mod_authn_core.so
LoadModule authn_file_module $M/mod_authn_file.so
LoadModule auth_digest_module $M/mod_auth_digest.so
LoadModule alias_module $M/mod_alias.so
LoadModule dav_module $M/mod_dav.so
LoadModule dav_fs_module $M/mod_dav_fs.so
DavLockDB $A/davlock
Alias ${path%/} $A/dav
<Directory $A/dav>
    Dav On
    AuthType Digest
    AuthName $realm
    AuthDigestProvider file
    AuthUserFile $A/users.digest
    Require valid-user
</Directory>
CONF
    [ -n "$runas" ] && chown www-data:www-data "$A"
    apache2 -f "$A/httpd.conf" -k start
    for _ in $(seq 20); do curl -s -o /dev/null "$MAC_URL" && break; sleep 0.5; done
fi
echo "WebDAV servers ready: $DORLEMEX_URL (DORLEMEX stand-in), $MAC_URL (apache2)."
