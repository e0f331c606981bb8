# Sourced by build.sh and uac.sh: the environment the programs run in here, under Mono.
# The registry is kept in .registry (MONO_REGISTRY_PATH), filled by the installer stand-in;
# libshell32.so (the shell icon stand-in) is found through LD_LIBRARY_PATH; stubs/path holds the
# command interpreter (COMSPEC) and xdg-open stand-ins.
top="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
export MONO_REGISTRY_PATH="$top/.registry"
export MONO_IOMAP=all
export LD_LIBRARY_PATH="$top/stubs/shell32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export PATH="$top/stubs/path:$PATH"
export COMSPEC="$top/stubs/path/cmd"
UAC_BIN="$top/src/Telvetia.UAC.UI/bin/Debug"
# UAC.AppStart runs "<bin>\UniversalConsole.exe"; Mono takes the folder before the backslash as the
# program's own, so the console's assemblies are also found through MONO_PATH.
export MONO_PATH="$UAC_BIN${MONO_PATH:+:$MONO_PATH}"
mono "$top/stubs/Installer/bin/Debug/Installer.exe" "$UAC_BIN" \
  "UAC.Replace=$top/src/Telvetia.UAC.Replace/bin/Debug/Telvetia.UAC.Replace.dll" \
  "UAC.Word2XML=$top/src/TelveTia.Word2XML/bin/Debug/TelveTiaWord2XML.exe" \
  "$top/stubs/InternetExplorer/bin/Debug/InternetExplorer.dll" "$top/stubs/Word/bin/Debug/Word.dll" >/dev/null
