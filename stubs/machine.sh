# The sample Windows machine of stubs/machine: a Windows environment, Mono's registry
# (MONO_REGISTRY_PATH) and the stand-ins' settings. Sourced by stubs/start and tests/run.
M="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)/machine"
export SystemDrive="$M" SystemRoot="$M/windows" ProgramFiles="$M/program files" ProgramData="$M/programdata"
export UserProfile="$M/users/alice" Temp="$M/users/alice/appdata/local/temp"
export MONO_REGISTRY_PATH="$M/registry" MONO_IOMAP=all
export WMI_REPOSITORY="$M/wmi.xml"
S="$(dirname "$M")/bin"
export LD_PRELOAD="$S/libkernel32.so" LD_LIBRARY_PATH="$S${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
