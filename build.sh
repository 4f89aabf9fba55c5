#!/usr/bin/env bash
# callaLor's two commands, from a clean checkout on a new machine:
#   bash build.sh test    builds the program and its tests and runs all tests (on Xvfb)
#   bash build.sh start   builds the program and starts it on $DISPLAY, with the stand-in
#                         databases beside it (made from stubs/data when missing)
# Each installs the Debian packages it needs when they are missing; dotnet restores NuGet's.
set -euo pipefail
cd "$(dirname "$0")"
mode="${1:-}"
packages=(mono-runtime libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil libmono-sqlite4.0-cil sqlite3)
[ "$mode" = test ] && packages+=(mono-devel libmono-system-xml-linq4.0-cil xvfb xauth)
missing=()
for p in "${packages[@]}"; do
  dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p")
done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi

case "$mode" in
  test)
    dotnet build tests/callaLor.Tests.vbproj -nologo -v quiet -clp:ErrorsOnly
    runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
    set +e
    xvfb-run -a mono "$runner" tests/bin/Debug/net48/callaLor.Tests.dll -parallel none -noshadow | tee /tmp/callaLor-tests.log
    rc=${PIPESTATUS[0]}
    set -e
    # The closing line in the plain form: 'N passed, N failed'.
    sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/callaLor-tests.log |
      awk '{ printf "xunit: %d passed, %d failed, %d skipped\n", $1 - $2 - $3 - $4, $2 + $3, $4 }'
    exit "$rc"
    ;;
  start)
    dotnet build src/callaLor.vbproj -nologo -v quiet -clp:ErrorsOnly
    out=src/bin/Debug/net48
    for script in stubs/data/*.sql; do
      db="$out/$(basename "$script" .sql).accdb"
      [ -f "$db" ] || sqlite3 "$db" < "$script"
    done
    exec mono "$out/callaLor.exe"
    ;;
  *)
    echo "usage: bash build.sh test|start" >&2
    exit 2
    ;;
esac
