#!/usr/bin/env bash
# Brings up the stand-ins of this folder, runs the command it is given, then stops the server:
# the install key that the installer makes (HKLM\Software\xl-viking, empty; under Mono as root
# a folder), the activation server on 127.0.0.1, and ACTIVATION_URL pointing the program at it.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${ACTIVATION_PORT:-8765}
mkdir -p /etc/mono/registry/LocalMachine/software/xl-viking
dotnet build -nologo -v q "$here/ActivationServer" >&2
mono "$here/ActivationServer/bin/Debug/net48/ActivationServer.exe" "$port" &
server=$!
trap 'kill $server' EXIT
for _ in $(seq 100); do (: > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
export ACTIVATION_URL="http://127.0.0.1:$port/activate_trial.php"
"$@"
