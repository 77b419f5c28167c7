#!/usr/bin/env bash
# Builds the program, the stand-in and the tests, then runs the tests under Mono in a display of
# their own, with a Mono registry folder and a home folder (My Documents, where the log goes) made
# for the run. -noappdomain: the tests find the stand-in beside their own folder, and Mono's
# Windows Forms must not be finalized by an AppDomain unload.
set -eu
cd "$(dirname "$0")"
dotnet build tests -c Release -nologo -v q
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
run=$(mktemp -d)
HOME="$run" MONO_REGISTRY_PATH="$run/registry" xvfb-run -a \
    mono "$runner" tests/bin/Release/net48/KCBatchRemovalandExportUtility.Tests.dll -noshadow -noappdomain
