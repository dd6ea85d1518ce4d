#!/bin/bash
# Starts the installer under Mono with the stand-ins (see README): the Minecraft install in
# run/appdata, laid when absent, and the working folder run/work.
source "$(dirname "$0")/stubs/env.sh" || exit 1
export XDG_CONFIG_HOME=$run/appdata
[ -f "$XDG_CONFIG_HOME/.minecraft/bin/minecraft.jar" ] || lay_minecraft "$XDG_CONFIG_HOME"
lay_trust "$XDG_CONFIG_HOME"
mkdir -p "$run/work"
lay_drive_c "$run/work"
cd "$run/work" && http_proxy=$proxy exec mono "$exe" "$@"
