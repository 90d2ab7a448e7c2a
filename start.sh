#!/usr/bin/env bash
# Builds the program, makes the sample disk images (tests/make-images.sh, as root) unless
# GETLOSTDATA_DISKS already names images, and starts the program on them under the current display.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dotnet build -nologo -v q "$here/src/GetLostData.vbproj" >/dev/null
if [ -z "${GETLOSTDATA_DISKS:-}" ]; then
  [ -f "$here/tests/images/disk1.img" ] || "$here/tests/make-images.sh" >/dev/null
  export GETLOSTDATA_DISKS="$here/tests/images/disk0.img:$here/tests/images/disk1.img"
fi
export MONO_IOMAP=all
exec mono "$here/src/bin/Debug/net48/GetLostData.exe" "$@"
