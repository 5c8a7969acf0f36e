#!/usr/bin/env bash
# Starts Updater.exe under Mono against the stand-in update host (stubs/UpdateHost), which serves the stand-in
# POS application (stubs/POS) as version 1.0. Needs a display: DISPLAY, else Xvfb's :99. PORT picks the host's port.
set -e
cd "$(dirname "$0")"
port=${PORT:-8080}
run=${TMPDIR:-/tmp}/updater-run
for project in src stubs/UpdateHost stubs/POS; do dotnet build -v q -nologo $project; done
bin=src/bin/Debug/net48
rm -rf "$run"
mkdir -p "$run/www/POS/1.0" "$run/home/Desktop"
printf 1.0 > "$run/www/POS/version.txt"
cp stubs/POS/bin/Debug/net48/AlveVio.POS.exe "$run/www/POS/1.0/"
cp $bin/Updater.exe "$run/www/POS/"
# AlveVioPath, the Updater's own setting, in the current user's registry of Mono; the other settings start anew.
registry=~/.mono/registry/CurrentUser/software/raldetro/alvevio
mkdir -p $registry
printf '<values>\n<value name="AlveVioPath" type="string">%s/AlveVio/</value>\n</values>\n' "$run" > $registry/values.xml
# The stand-in host's certificates are trusted under XDG_CONFIG_HOME: for this run alone.
export XDG_CONFIG_HOME="$run/config"
mono stubs/UpdateHost/bin/Debug/net48/UpdateHost.exe "$run/www" $port &
trap "kill $! 2>/dev/null || true" EXIT
sleep 1
# The pipe ends once the Updater, the Updater it restarts from AlveVioPath and the application have all ended.
DISPLAY=${DISPLAY:-:99} MONO_IOMAP=all MONO_PATH=$bin http_proxy=http://127.0.0.1:$port UserProfile="$run/home" \
  mono $bin/Updater.exe | cat
