#!/usr/bin/env bash
# Lays out a run folder for the suite under Mono, after `dotnet build SupportSuite.slnx`:
#   <run>/setup                  the installer and uninstaller with the product MSI's stand-in (msiinstaller.exe) and
#                                its package; setup/Payload/MellaDor holds the files the package installs
#   /MellaDor/...                the suite's program folders, as the code builds them from the Program Files folder,
#                                which Mono leaves empty (so they are reset by every layout: one run at a time);
#                                empty until the installer runs, or filled at once with --installed
#   <run>/Windows, <run>/bin     Windows tools' stand-ins (bin goes first on PATH)
#   <run>/env.sh                 the environment of a run: `cd <run> && . ./env.sh` before starting a program
# Usage: bash layout.sh <run folder> [--installed]
set -e
top=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1" && R=$(cd "$1" && pwd)
app="$R/setup/Payload/MellaDor/IXVEVO Support Framework"
hc="$R/setup/Payload/MellaDor/IXVEVO Health Check"
rm -rf /MellaDor
mkdir -p "$R"/{setup,bin,Temp,ProgramData,LocalAppData,Public,registry,home} "$R/Windows/system32" "$R/Windows/Help/OEM" \
         "$R/Windows/Microsoft.NET/Framework/v2.0.50727" "$app/Resources" "$hc/tools"

# The built output of a project folder, copied into a folder of the run.
place() { if [ -d "$top/$1/bin/Debug/net48" ]; then mkdir -p "$2" && cp -r "$top/$1/bin/Debug/net48/." "$2/"; fi; }
# The logging stand-in under the names the code starts.
standin() { for f in "$@"; do mkdir -p "$(dirname "$f")"; ln -sf "$top/stubs/programs/stand-in.sh" "$f"; done; }

# The code spells the Windows help folder both ways.
ln -s Help "$R/Windows/help" && ln -s OEM "$R/Windows/Help/oem"

place 003_InstallDORDALIO/src "$R/setup"
place 013_UninstallDORDALIO/src "$R/setup"
place stubs/msiexec "$R/setup"
mv "$R/setup/msiexec.exe" "$R/setup/msiinstaller.exe"
place stubs/msiexec "$R/Windows/system32"
cp "$R/Windows/system32/msiexec.exe" "$R/bin/msiexec"
place 012_ProdConfig/src "$app/Resources"
place 008_DrariRix/src "$app/Resources/Updater"
# unzip.exe in the Health Check's tools folder, handing on to Debian's unzip; the code starts it as "Tools\unzip.exe"
# (a start needs the exact case), so the installed folder also answers to that name. Likewise the updater starts
# "System32\schtasks" (also without .exe).
ln -sf "$top/stubs/unzip/unzip.exe" "$hc/tools/unzip.exe"
if [ -w / ]; then mkdir -p "/MellaDor/IXVEVO Health Check/tools" && ln -s tools "/MellaDor/IXVEVO Health Check/Tools"; fi
ln -s system32 "$R/Windows/System32" && standin "$R/Windows/system32/schtasks"
place 012_ProdConfig/GARRIRA_SKU "$app/Resources"
# The SKU list is loaded only when signed by the company: signed with the test certificate (stubs/wintrust).
if [ -f "$app/Resources/GARRIRA_SKU.dll" ]; then bash "$top/stubs/wintrust/sign.sh" "$app/Resources/GARRIRA_SKU.dll"; fi
place 009_IXVEVOBasicDiags/src "$app/Resources/HPSystemBoardCheck"
place 010_IXVEVOBasicDiags/src "$app/Resources/HPTVTunerCheck"
cp "$top/009_IXVEVOBasicDiags/src/Resources/ResourceChecks.xml" "$app/Resources/"
cp -r "$top/SupportFramework/IXVEVO.SupportFramework/Resources/." "$app/Resources/"
# The vendor diagnostic tools' stand-in, beside the check that starts them.
for t in cpu-diags cmos-diags mbd-diags rtctimer-diags; do ln -sf "$top/stubs/diag-tools/diag-tool.sh" "$app/Resources/HPSystemBoardCheck/$t.exe"; done
ln -sf "$top/stubs/diag-tools/diag-tool.sh" "$app/Resources/HPTVTunerCheck/AVerTVDiag.exe"
place 005_HardDriveCheck/src "$app/Resources/HPHDDCheck"
mkdir -p "$app/Resources/HPHDDCheck/DorroRen" && ln -sf "$top/stubs/hdd-diags/hdd-diags.sh" "$app/Resources/HPHDDCheck/DorroRen/hdd-diags.exe"
place 006_OpticalDriveCheck/src "$app/Resources/HPODDCheck"
mkdir -p "$app/Resources/HPODDCheck/BranoFen" && cp "$top/stubs/odd-diags/odd-diags.msg" "$app/Resources/HPODDCheck/BranoFen/" \
  && ln -sf "$top/stubs/odd-diags/odd-diags.sh" "$app/Resources/HPODDCheck/BranoFen/odd-diags.exe"
place 011_BRIVAZA/src "$app/Warranty"
place 007_FenraNix/src "$app/Resources"
# The Help and Support scripts folder of Windows, which the content updater (007) downloads into; 007 also spells
# the OEM folder "Oem".
mkdir -p "$R/Windows/Help/OEM/scripts" && ln -s OEM "$R/Windows/Help/Oem"
place 001_ContactTechnicalSupport/src "$app/Resources/ContactTechnicalSupport"
place 002_NorlaFenNorlaFen/src "$app/Resources/NorlaFen"
standin "$app/Warranty/CASLExec.exe"

standin "$app/GARRIRA.exe" "$app/GARRIRA_Utils.exe" "$app/Resources/Resource.exe" "$app/Resources/HPHelpUpdater.exe" \
        "$app/Resources/GARRIRAMessenger/GARRIRAMsgr.exe" "$hc/tools/HPHASUtil.exe" \
        "$R/bin/regsvr32.exe" "$R/bin/taskkill" "$R/bin/taskkill.exe" "$R/Windows/system32/schtasks.exe" \
        "$R/Windows/Microsoft.NET/Framework/v2.0.50727/installutil.exe" "$R/Temp/Ceement/install.cmd"
# The ACLM component's MSI, which the installer finds in the temp folder: a package of the msiexec stand-in.
echo '<Package ProductCode="{5B7D2E10-6A4C-4E1F-9C3B-2D8E7F4A1C05}" Version="1.0.0.0" />' > "$R/Temp/IXVEVO ActiveCheck Local Mode.msi"
echo "stand-in for the tray DLL" > "$app/Resources/GARRIRATaskbar.dll"
# Mono leaves the System folder empty, so the code starts net.exe and sc.exe from the root folder.
if [ -w / ]; then standin /net.exe /sc.exe; fi

# The Windows machine in Mono's registry (key folders are lower case): .NET 3.5 is there, and TestInstall lets the
# installer run on an OS whose version (the Linux kernel's) it does not know.
regvalue() { d="$R/registry/LocalMachine/$(echo "$1" | tr 'A-Z\\' 'a-z/')"; mkdir -p "$d"
             [ -z "$2" ] || printf '<values>\n<value name="%s"\ntype="string">%s</value>\n</values>\n' "$2" "$3" > "$d/values.xml"; }
regvalue 'Software\Microsoft\NET Framework Setup\NDP\v3.5'
regvalue 'Software\Microsoft\Windows\CurrentVersion\SharedDLLs'
regvalue 'Software\MellaDor\HPActiveSupport' TestInstall 1

cat > "$R/env.sh" <<EOF
export MONO_IOMAP=all MONO_REGISTRY_PATH="$R/registry" HOME="$R/home" PROCESSOR_ARCHITECTURE=x86
export temp="$R/Temp" TEMP="$R/Temp" TMP="$R/Temp" windir="$R/Windows" SystemRoot="$R/Windows" systemroot="$R/Windows"
export ProgramFiles=/ PROGRAMFILES=/ programfiles=/ ProgramData="$R/ProgramData" programdata="$R/ProgramData" LOCALAPPDATA="$R/LocalAppData" localAppdata="$R/LocalAppData" public="$R/Public"
export IXVEVO_STUB_LOG="$R/stand-ins.log" IXVEVO_WMI_MACHINE="\${IXVEVO_WMI_MACHINE:-$top/stubs/System.Management/machine.xml}"
export PATH="$R/bin:\$PATH"
# Mono takes a program started by a Windows path (\MellaDor\...) as relative, so it looks for its assemblies here
# (the suite's own, as the installed folders hold them).
export MONO_PATH="$app/Resources:$app/Warranty"
EOF

if [ "$2" = --installed ]; then (cd "$R" && . ./env.sh && mono Windows/system32/msiexec.exe /i "setup/IXVEVO Support Assistant.msi"); fi
