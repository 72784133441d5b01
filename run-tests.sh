#!/usr/bin/env bash
# Builds every part and runs all the tests, one test project at a time (they share MariaDB).
# Needs MariaDB on 127.0.0.1 with user mps / password mps, and moto_server for 014's SQS tests (see README).
set -euo pipefail
cd "$(dirname "$0")"
export LANG=pt_BR.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
export MONO_REGISTRY_PATH="$(mktemp -d)"
# A local SQS server for 014's SQS tests.
moto_server -H 127.0.0.1 -p 5000 >/dev/null 2>&1 &
trap "kill $!" EXIT
until (exec 3<>/dev/tcp/127.0.0.1/5000) 2>/dev/null; do sleep 0.2; done
export AWS_ENDPOINT_URL_SQS=http://127.0.0.1:5000
dotnet test Backend.slnx -m:1
