#!/bin/bash
# Stand-in install for this machine: lays out the VAP/VRP root in the folder given and
# registers it in Mono's registry (both INFO keys' ROOTDIR). Build stubs/RServer first.
set -e
root=$(realpath -m "${1:?usage: setup.sh <install folder>}")
here=$(dirname "$(realpath "$0")")
mkdir -p "$root/Cmd/dataViewer" "$root/Lib"
cp "$here"/RServer/bin/Debug/net48/{RServer.exe,RServCommon.dll} "$root/Cmd/dataViewer/"
cp "$here/../src/VRPlib.R" "$root/Lib/"
for key in "visual analytics platform" "visual r platform"; do
  dir="/etc/mono/registry/LocalMachine/software/telsatec inc./$key/info"
  mkdir -p "$dir"
  printf '<values>\n<value name="ROOTDIR"\ntype="string">%s</value>\n</values>\n' "$root" > "$dir/values.xml"
done
echo "installed in $root"
