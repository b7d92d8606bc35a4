#!/bin/bash
# Prepares a working folder for running the tools here under MONO_IOMAP=all, as a Windows
# machine of the office would hold it. File operations map C:\Revit\Common\x to C:/Revit/Common/x,
# while programs the tools start by a Windows path are found under that whole name, so both are
# made: the stand-ins for Keynote Manager (with its ini in the user's application data, as after
# its first run), UpdateKeynoteDB (local and network copies) and Explorer, and the local
# C:\Revit\Common\RFTools.ini whose network paths point at network/ in the folder.
# Usage: run-folder.sh FOLDER   (the built stand-ins are taken from out/)
set -e
out="$(cd "$(dirname "$0")/../out" && pwd)"
cd "$1"
mkdir -p "C:/Revit/Common" "C:/WINDOWS" network
cp "$out/Keynote Manager.exe" "C:/Revit/Common/"
cp "$out/UpdateKeynoteDB.exe" network/
cp "$out/UpdateKeynoteDB.exe" "C:/Revit/Common/"
touch -d "2019-01-01" network/UpdateKeynoteDB.exe "C:/Revit/Common/UpdateKeynoteDB.exe"
cp "$out/explorer.exe" "C:/WINDOWS/"
chmod +x "C:/Revit/Common/"*.exe C:/WINDOWS/explorer.exe network/*.exe
for f in "Revit/Common/Keynote Manager.exe" "Revit/Common/UpdateKeynoteDB.exe" "WINDOWS/explorer.exe"; do
  ln -sf "C:/$f" "C:\\${f//\//\\}"
done
ini="${XDG_CONFIG_HOME:-$HOME/.config}/Keynote Manager/Keynote Manager.ini"
[ -f "$ini" ] || { mkdir -p "$(dirname "$ini")"; printf 'LastUsed=\r\n' > "$ini"; }
printf '[2019AddinsNetworkPath]=%s/network/\r\n[CommonAddinsNetworkPath]=%s/network/\r\n' "$PWD" "$PWD" > "C:/Revit/Common/RFTools.ini"
