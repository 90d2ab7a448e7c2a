#!/usr/bin/env bash
# Builds the program and its tests, makes the sample disk images and runs all tests (under Xvfb when
# there is no display). Arguments: part of a test name, to run only the tests it names.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
"$here/make-images.sh" "$here/images" >/dev/null
dotnet build -nologo -v q "$here/GetLostData.Tests.vbproj" | grep -E "error|rror\(s\)" || true
export GETLOSTDATA_DISKS="$here/images/disk0.img:$here/images/disk1.img" GETLOSTDATA_FILES="$here/images/files"
export MONO_IOMAP=all
run=(mono "$here/bin/Debug/net48/GetLostData.Tests.exe" "$@")
if [ -n "${DISPLAY:-}" ]; then "${run[@]}"; else xvfb-run -a -s "-screen 0 1280x1024x24" "${run[@]}"; fi
