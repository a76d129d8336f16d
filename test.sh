#!/usr/bin/env bash
# Builds the whole solution and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Libraries.slnx
dotnet test Libraries.slnx --no-build
