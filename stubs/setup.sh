#!/usr/bin/env bash
# Builds SYNEVEL and lays out what it needs from stubs/ on this (non-Windows) machine:
# - the stand-in Windows programs (stubs/bin), one copy per name, in $SYNEVEL_PROGRAMS (on PATH and
#   the working folder when started) and the sibling tools beside synevel.exe;
# - the admin share \\NAME\c$ of each stand-in computer, which MONO_IOMAP=all maps to /NAME/c$
#   (\\NAME\C$ to the link /NAME/C$);
# - the MSINFO key of Mono's machine registry, pointing at the stand-in msinfo32.exe;
# - the LDAP directory (stubs/ldap) on 127.0.0.1:3389.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
app="${SYNEVEL_APP:-$root/src/bin/Debug/net48}"
programs="${SYNEVEL_PROGRAMS:-$app/programs}"
dotnet build "$root/src/SYNEVEL.vbproj" -nologo -v q
dotnet build "$root/stubs/bin/StandIn.vbproj" -nologo -v q -o "$root/stubs/bin/bin/out"
standin="$root/stubs/bin/bin/out/StandIn.exe"
mkdir -p "$programs"
while read -r name; do
  [ -n "$name" ] && install -m 755 "$standin" "$programs/$name"
done < "$root/stubs/bin/names.txt"
while read -r name; do
  [ -n "$name" ] && install -D -m 755 "$standin" "$app/$name"
done < "$root/stubs/bin/appfiles.txt"
# The code looks for remreg.exe, admgmt.exe and perfmonitor.exe in the lower-cased program folder,
# which Windows takes for the same folder: here it is a link to it.
lower=$(printf '%s' "$app" | tr '[:upper:]' '[:lower:]')
[ -d "$lower" ] || { mkdir -p "$(dirname "$lower")" && ln -s "$app" "$lower"; }
# MSinfo finds msinfo32 through HKLM\SOFTWARE\Microsoft\Shared Tools\MSINFO (Path) of this machine,
# which Mono keeps under /etc/mono/registry (writable by root).
msinfo="/etc/mono/registry/LocalMachine/software/microsoft/shared tools/msinfo"
mkdir -p "$msinfo" 2>/dev/null && printf '<values>\n<value name="Path"\ntype="string">%s</value>\n</values>\n' \
  "$programs/msinfo32.exe" > "$msinfo/values.xml" || echo "setup: cannot write $msinfo (MSinfo needs it)"
for data in "${SYNEVEL_STANDINS:-$app/computers}"/*.txt; do
  mkdir -p "/$(basename "$data" .txt)/c\$/windows/system32"
  [ -e "/$(basename "$data" .txt)/C\$" ] || ln -s 'c$' "/$(basename "$data" .txt)/C\$"
done
bash "$root/stubs/ldap/start-ldap.sh"
