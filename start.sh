#!/usr/bin/env bash
# Builds UpgradeVersion and starts it as the main application does: in the application folder
# (APP_DIR, default ./app), with one argument (the default below, or the one given), while an FTP
# server (127.0.0.1:2121) and an HTTP server (127.0.0.1:8080) serve the new version made from stubs/.
set -e
root=$(cd "$(dirname "$0")" && pwd)
app=${APP_DIR:-$root/app}
[ $# -gt 0 ] || set -- "127.0.0.1:2121|upgrade|ftpsecret|TRUE|http://127.0.0.1:8080|proxyuser|proxysecret"

for project in src stubs/MainApplication; do
    log=$(dotnet build "$root/$project" -o "$root/build" -v q --nologo) || { echo "$log" >&2; exit 1; }
done
mkdir -p "$app"
cp -r "$root/build/." "$root/stubs/Login.JPG" "$app"

serve=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; rm -rf "$serve"' EXIT
cp "$root"/stubs/version4/* "$serve"
(cd "$serve" && /usr/bin/python3 -m zipfile -c Application_Version4.zip *)
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u upgrade -P ftpsecret -d "$serve" >/dev/null 2>&1 & pids+=($!)
/usr/bin/python3 -m http.server 8080 --bind 127.0.0.1 --directory "$serve" >/dev/null 2>&1 & pids+=($!)
for port in 2121 8080; do
    until (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; do sleep 0.2; done
done

display=()
[ -n "$DISPLAY" ] || display=(xvfb-run -a)
cd "$app"
MONO_IOMAP=all "${display[@]}" mono UpgradeVersion.exe "$@"
