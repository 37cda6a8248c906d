#!/usr/bin/env bash
# STAND-IN for IIS's web server: serves every virtual directory that the Designer registered
# (stubs/IISMetabase) for one server and web site number at http://SERVER/NAME/ on port 80,
# through stubs/aspnet-host.sh.
#   iis-serve.sh start SITE_NO [SERVER]     (SERVER defaults to localhost)
#   iis-serve.sh stop
set -eu
here=$(cd "$(dirname "$0")" && pwd)
metabase=${IIS_METABASE:-${XDG_CONFIG_HOME:-$HOME/.config}/iis-metabase.xml}
case ${1:-} in
stop) exec "$here/aspnet-host.sh" stop 80 ;;
start)
  root="IIS://${3:-localhost}/W3SVC/$2/Root"
  mapfile -t apps < <(/usr/bin/python3 - "$metabase" "$root" <<'PY'
import sys, xml.etree.ElementTree as et
for site in et.parse(sys.argv[1]).getroot().iter("site"):
    if site.get("path", "").lower() == sys.argv[2].lower():
        for vdir in site.iter("vdir"):
            print("/%s:%s:%s" % (vdir.get("name"), vdir.get("Path"), vdir.get("DefaultDoc") or "default.aspx"))
PY
)
  [ ${#apps[@]} -gt 0 ] || { echo "no virtual directories for $root in $metabase" >&2; exit 1; }
  exec "$here/aspnet-host.sh" start 80 "${apps[@]}" ;;
*) echo "usage: $0 start SITE_NO [SERVER] | stop" >&2; exit 2 ;;
esac
