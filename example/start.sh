#!/bin/bash
# Builds and starts the example host under Mono; the data folder and settings stay in example/run.
set -e
cd "$(dirname "$0")"
dotnet build ExampleHost.vbproj -nologo -v q -clp:ErrorsOnly >&2
export UserProfile="${UserProfile:-$PWD/run}" HOME="${HOME_FOR_EXAMPLE:-$PWD/run}" MONO_IOMAP=all
mkdir -p "$UserProfile/Documents"
script="$(realpath "${1:-/dev/stdin}")"
if [ -n "$DISPLAY" ]; then exec mono bin/Debug/ExampleHost.exe "$script"; fi
exec xvfb-run -a mono bin/Debug/ExampleHost.exe "$script"
