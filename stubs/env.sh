# Sourced by start.sh and test.sh: builds the installer and sets up the stand-ins named in the README.
# The mod's site runs on 127.0.0.1:$SITE_PORT and the installer reaches it with http_proxy=$proxy
# (not set for dotnet's own restore); for https it shows run/site.crt, made here for
# files.modhost.example. xdg-open comes from stubs/bin. What it generates is in run/.
root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
run=$root/run
exe=$root/src/bin/Debug/net48/TeamFortress2ModInstaller.exe
export SITE_PORT=${SITE_PORT:-8642}
proxy=http://127.0.0.1:$SITE_PORT
export MONO_IOMAP=all PATH=$root/stubs/bin:$PATH XDG_OPEN_LOG=$run/xdg-open.log

# lay_minecraft FOLDER: the Minecraft install in the app-data folder FOLDER
lay_minecraft() {
  mkdir -p "$1/.minecraft/bin"
  cp -r "$root/stubs/minecraft/mods" "$root/stubs/minecraft/config" "$1/.minecraft/"
  (cd "$root/stubs/minecraft/jar" && python3 -m zipfile -c "$1/.minecraft/bin/minecraft.jar" *)
}

# lay_trust FOLDER: Mono's store of trusted certificates in the app-data folder FOLDER holds the site's
lay_trust() {
  mkdir -p "$1/.mono/new-certs/Trust"
  cp "$run/site.crt" "$1/.mono/new-certs/Trust/$(openssl x509 -hash -noout -in "$run/site.crt").0"
}

# lay_drive_c FOLDER: drive C:'s Minecraft_Backup folder in the working folder FOLDER. The backup zip
# goes to C:/Minecraft_Backup; Directory.Exists("C:\Minecraft_Backup") and CreateDirectory("C:\Minecraft_Backup\")
# look for those literal names, here links to it.
lay_drive_c() {
  mkdir -p "$1/C:/Minecraft_Backup"
  ln -sfn "C:/Minecraft_Backup" "$1/C:\\Minecraft_Backup"
  ln -sfn "C:/Minecraft_Backup" "$1/C:\\Minecraft_Backup\\"
}

dotnet build "$root/src" --nologo -v q || return 1
mkdir -p "$run/site"
cp -r "$root/stubs/site/." "$run/site/"
mkdir -p "$run/site/req"
cp "$(dirname "$exe")/ICSharpCode.SharpZipLib.dll" "$run/site/req/"
[ -f "$run/site.crt" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=files.modhost.example \
  -addext subjectAltName=DNS:files.modhost.example -keyout "$run/site.key" -out "$run/site.crt" 2>/dev/null || return 1
if ! (: </dev/tcp/127.0.0.1/$SITE_PORT) 2>/dev/null; then
  python3 "$root/stubs/site.py" "$run/site" "$SITE_PORT" "$run/site.crt" "$run/site.key" >>"$run/site.log" 2>&1 &
  for _ in $(seq 50); do (: </dev/tcp/127.0.0.1/$SITE_PORT) 2>/dev/null && break; sleep 0.1; done
fi
