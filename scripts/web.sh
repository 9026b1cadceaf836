#!/bin/bash
# Starts the web host (see apache2.conf) on a copy of the web root 001_Symera/src, which the
# mod_mono worker reads as www-data. The build must have run first.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN=/tmp/symera-run
[ -f "$RUN/apache2.pid" ] && kill "$(cat "$RUN/apache2.pid")" 2>/dev/null || true
for i in $(seq 50); do (echo >/dev/tcp/127.0.0.1/8080) 2>/dev/null || break; sleep 0.2; done
rm -rf "$RUN/www" "$RUN/mono" "$RUN/apache2.pid"
mkdir -p "$RUN/www" "$RUN/mono"
cp -r "$ROOT/001_Symera/src/." "$RUN/www/"
rm -rf "$RUN/www/obj"
chown -R www-data:www-data "$RUN/www" "$RUN/mono"
sed "s|@RUN@|$RUN|g" "$ROOT/scripts/apache2.conf" > "$RUN/apache2.conf"
apache2 -f "$RUN/apache2.conf" -k start
# The first request starts the mod_mono worker and compiles the pages.
for i in $(seq 120); do
    curl -s -o /dev/null -m 60 http://127.0.0.1:8080/Default.aspx && break
    sleep 1
done
