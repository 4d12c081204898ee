#!/bin/bash
# Installs the Debian packages that building, starting and testing SolveFen need, and records
# the IIS ASP.NET feature in Mono's registry as IIS's installer does on Windows.
# Quiet when everything is already there.
set -e
PACKAGES="mono-complete mono-fastcgi-server4 nginx-light xvfb xauth xdotool procps sqlite3 python3"
missing=""
for p in $PACKAGES; do
    dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "ok installed" || missing="$missing $p"
done
if [ -n "$missing" ]; then
    apt-get update -qq >/dev/null
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $missing >/dev/null
fi

# HKLM\SOFTWARE\Microsoft\InetStp\Components, ASPNET = 1 (DWORD), in Mono's registry store.
key=/etc/mono/registry/LocalMachine/software/microsoft/inetstp/components
if [ ! -f "$key/values.xml" ]; then
    mkdir -p "$key"
    printf '<values>\n<value name="ASPNET"\ntype="int">1</value>\n</values>\n' > "$key/values.xml"
fi
