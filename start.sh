#!/usr/bin/env bash
# Starts the agent here under Mono, with the stand-ins it talks to (see README.md): Evolution API
# (instance "main" connected, "phone2" not), DNS-over-HTTPS and the vendor's back end. Without a
# DISPLAY it starts Xvfb on :99 and trayer, the tray that holds the agent's menu.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
run="$root/stubs/run"
mkdir -p "$run"
dotnet build "$root/src/TeltaDexAgent.vbproj" -nologo -v q >/dev/null
dotnet build "$root/stubs/StandIns/StandIns.vbproj" -nologo -v q >/dev/null
bash "$root/stubs/make-certs.sh"
bin="$root/src/bin/Debug/net48"

if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  if [ ! -e /tmp/.X11-unix/X99 ]; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
    sleep 1
    trayer --edge top --align right --widthtype request --height 24 >/dev/null 2>&1 &
    sleep 1
  fi
fi

if [ ! -f "$run/stand-ins.pid" ] || ! kill -0 "$(cat "$run/stand-ins.pid")" 2>/dev/null; then
  mono "$root/stubs/StandIns/bin/Debug/net48/StandIns.exe" \
    evolution --port 18081 --https-port 443 --apikey local-key --instance main=open --instance phone2=close --outbox "$run/outbox.jsonl" -- \
    doh --https-port 18053 --host api.erp-vendor.example=127.0.0.1 -- \
    backend --https-port 18491 --user operator:operator-pass --notifications "$root/stubs/data/notifications.json" \
      --release "$root/stubs/data/release.json" --package-folder "$root/stubs/data/package" \
    >"$run/stand-ins.log" 2>&1 &
  echo $! >"$run/stand-ins.pid"
  sleep 2
fi

# The settings file names the Evolution stand-in; the program's config points at the others.
data="${XDG_DATA_HOME:-$HOME/.local/share}/TeltaDex/Agent"
mkdir -p "$data"
python3 - "$data/settings.json" "$bin/TeltaDex.Agent.exe.config" <<'PY'
import json, os, sys, xml.etree.ElementTree as ET
path = sys.argv[1]
settings = json.load(open(path, encoding="utf-8-sig")) if os.path.exists(path) else {}
settings.update(BaseUrl="http://127.0.0.1:18081/api/evolution", InstanceName="main", ApiKey="local-key")
json.dump(settings, open(path, "w"))
tree = ET.parse(sys.argv[2])
app = tree.getroot().find("appSettings")
for key, value in (("BackendBaseUrl", "https://localhost:18491"), ("DohResolverUrl", "https://localhost:18053/dns-query")):
    for old in app.findall(f"add[@key='{key}']"):
        app.remove(old)
    ET.SubElement(app, "add", key=key, value=value)
tree.write(sys.argv[2], encoding="utf-8", xml_declaration=True)
PY

MONO_IOMAP=all nohup mono "$bin/TeltaDex.Agent.exe" >"$run/agent.out" 2>&1 &
echo "Agent started (pid $!, DISPLAY=$DISPLAY). Stand-ins: pid $(cat "$run/stand-ins.pid"), log $run/stand-ins.log, outbox $run/outbox.jsonl"
