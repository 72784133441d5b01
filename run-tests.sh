#!/usr/bin/env bash
# Builds every part and runs all the tests, one test project at a time (they share MariaDB).
# Needs MariaDB on 127.0.0.1 with user mps / password mps (see README).
set -euo pipefail
cd "$(dirname "$0")"
export LANG=pt_BR.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
export MONO_REGISTRY_PATH="$(mktemp -d)"
dotnet test Backend.slnx -m:1
