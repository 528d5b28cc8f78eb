#!/usr/bin/env bash
# Starts the stand-ins, builds everything and runs both test projects under Mono, as the calling
# program's machine would.
set -euo pipefail
cd "$(dirname "$0")"
export LANG=tr_TR.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
bash stubs/start
dotnet test Program.sln
