#!/usr/bin/env bash
# Installs what is missing, builds, and runs every test against a private PostgreSQL and Xvfb.
source "$(dirname "$0")/services.sh"
h7670dk_install
dir=$(mktemp -d /tmp/h7670dk-check.XXXXXX) && chmod 755 "$dir"
cleanup() { h7670dk_stop_pg; kill "${H7670DK_XVFB:-0}" 2>/dev/null || true; rm -rf "$dir"; }
trap cleanup EXIT
h7670dk_start_pg "$dir/pg"
h7670dk_start_xvfb
export MONO_IOMAP=all
cd "$ROOT"
dotnet build src/H7670DK.vbproj -nologo -v q
set +e
dotnet test tests/H7670DK.Tests/H7670DK.Tests.vbproj -nologo "$@" | tee "$dir/test.log"
rc=${PIPESTATUS[0]}
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' "$dir/test.log"
exit $rc
