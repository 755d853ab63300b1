#!/usr/bin/env bash
# Starts the customs single-window site stand-in and a Chromium (DevTools port 9222) that reaches it.
#   stubs/CustomsSite/start.sh                 start both, print the environment, keep running until Ctrl-C
#   stubs/CustomsSite/start.sh CMD ARGS...     start both, run CMD with the environment set, then stop both
#   MONO_IOMAP=all stubs/CustomsSite/start.sh xvfb-run -a mono quabeNor/bin/Debug/net48/quabeNor.exe
#                                              the program (MONO_IOMAP=all: its paths built with \ name folders)
# Settings (environment): CUSTOMS_HTTPS_PORT (443), CUSTOMS_HTTP_PORT (80), CUSTOMS_CDP_PORT (9222), CUSTOMS_RUN (/tmp/customs-site)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
run="${CUSTOMS_RUN:-/tmp/customs-site}"
https_port="${CUSTOMS_HTTPS_PORT:-443}"
http_port="${CUSTOMS_HTTP_PORT:-80}"
cdp_port="${CUSTOMS_CDP_PORT:-9222}"
hosts=(swapp.singlewindow.cn www.singlewindow.cn app.singlewindow.cn query.customs.gov.cn cdn.jsdelivr.net i.chinaport.gov.cn table-sync.example)
mkdir -p "$run"

# jQuery from the npm package jquery@3.6.0 (fetched once, kept out of git)
jq="$here/.cache/jquery-3.6.0/package/dist/jquery.min.js"
if [ ! -f "$jq" ]; then
  mkdir -p "$here/.cache/jquery-3.6.0"
  (cd "$here/.cache/jquery-3.6.0" && npm pack --silent jquery@3.6.0 >/dev/null && tar xzf jquery-3.6.0.tgz)
fi

# build the stand-in when needed
exe="$here/bin/Debug/net48/CustomsSite.exe"
if [ ! -f "$exe" ] || [ -n "$(find "$here" -maxdepth 1 -name '*.vb' -newer "$exe")" ]; then
  dotnet build "$here/CustomsSite.vbproj" -v q -nologo >/dev/null
fi

# the data store is copied so the import pages fill a working copy, not the file in git
[ -f "$run/data.json" ] || cp "$here/data.json" "$run/data.json"
mono "$exe" --https-port "$https_port" --http-port "$http_port" --data "$run/data.json" --www "$here/www" \
  --jquery "$jq" --cert-dir "$run/cert" >"$run/site.log" 2>&1 &
site_pid=$!
for i in $(seq 1 50); do grep -q '^ready' "$run/site.log" 2>/dev/null && break; sleep 0.2; done
grep -q '^ready' "$run/site.log" || { cat "$run/site.log"; exit 1; }

# the program's own HTTP calls (PDF downloads): hosts entries and the certificate in the trust stores
if [ -w /etc/hosts ]; then
  for h in "${hosts[@]}"; do grep -qE "^127\.0\.0\.1[[:space:]]+$h\$" /etc/hosts || echo "127.0.0.1 $h" >>/etc/hosts; done
fi
if [ -w /usr/local/share/ca-certificates ] && [ "$https_port" = 443 ]; then
  cp "$run/cert/site.crt" /usr/local/share/ca-certificates/customs-site.crt
  update-ca-certificates >/dev/null 2>&1 || true
  command -v cert-sync >/dev/null && cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1 || true
fi

# Chromium and the embedded browser stand-in reach the stand-in for every customs host
rules=""
for h in "${hosts[@]}"; do
  if [ "$h" = query.customs.gov.cn ]; then port="$http_port"; else port="$https_port"; fi
  if [ "$port" = 443 ] || [ "$port" = 80 ]; then target=127.0.0.1; else target="127.0.0.1:$port"; fi
  rules="${rules:+$rules, }MAP $h $target"
done
flags=(--host-resolver-rules="$rules" --ignore-certificate-errors --remote-allow-origins=*)
[ "$(id -u)" = 0 ] && flags+=(--no-sandbox)
[ -z "${DISPLAY:-}" ] && flags+=(--headless=new)
chromium --remote-debugging-port="$cdp_port" --user-data-dir="$run/chrome" --no-first-run --no-default-browser-check \
  --disable-gpu "${flags[@]}" about:blank >"$run/chromium.log" 2>&1 &
chrome_pid=$!
for i in $(seq 1 50); do curl -s "http://127.0.0.1:$cdp_port/json/version" >/dev/null 2>&1 && break; sleep 0.2; done

# one command-line string, the rules quoted (the embedded browser stand-in passes it to Chromium as it is)
wv_args="--host-resolver-rules=\"$rules\" --ignore-certificate-errors"
[ "$(id -u)" = 0 ] && wv_args="$wv_args --no-sandbox"
export WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS="$wv_args"
{
  echo "export WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS=$(printf '%q' "$WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS")"
  echo "CUSTOMS_SITE_PID=$site_pid"
  echo "CUSTOMS_CHROME_PID=$chrome_pid"
} >"$run/env.sh"
stop() { kill "$chrome_pid" "$site_pid" 2>/dev/null || true; }
echo "customs site stand-in: https :$https_port, http :$http_port (pid $site_pid); chromium DevTools :$cdp_port (pid $chrome_pid)"
echo "environment: $run/env.sh"
if [ $# -gt 0 ]; then
  trap stop EXIT
  "$@"
else
  trap stop INT TERM
  wait "$site_pid"
fi
