#!/bin/bash
# Installs what the machine lacks: Mono's ASP.NET with fastcgi-mono-server4, and nginx (Debian packages).
set -e
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-fastcgi-server4 mono-runtime libmono-system-web4.0-cil \
        libmono-system-data4.0-cil libmono-i18n4.0-all nginx-light > /dev/null
fi
