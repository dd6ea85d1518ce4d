#!/bin/bash
# Builds the installer and its tests and runs them under Mono with the stand-ins (see README);
# starts Xvfb when there is no display.
source "$(dirname "$0")/stubs/env.sh" || exit 1
if [ -z "$DISPLAY" ]; then
  Xvfb :87 -screen 0 1024x768x24 >/dev/null 2>&1 &
  trap 'kill $!' EXIT
  export DISPLAY=:87
  sleep 1
fi
export XDG_CONFIG_HOME=$run/test/appdata TF2_PRISTINE=$run/test/pristine TF2_WORK=$run/test/work TF2_SITE=$run/site
rm -rf "$run/test"
lay_minecraft "$TF2_PRISTINE"
lay_trust "$TF2_PRISTINE"
mkdir -p "$TF2_WORK"
lay_drive_c "$TF2_WORK"
dotnet build "$root/tests" --nologo -v q || exit 1
http_proxy=$proxy dotnet test "$root/tests" --no-build "$@"
