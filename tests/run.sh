#!/usr/bin/env bash
# The one command: installs what is missing (Debian's mono, postfix and dovecot), starts the local
# mail servers, builds every project and runs all tests under Mono. Its last line is
# "N passed, N failed"; it exits non-zero when a test failed or could not run.
set -u
cd "$(dirname "$0")/.."
bash tests/mailservers.sh || exit 1
dotnet build Calbelia.slnx -nologo -v q || exit 1
# The clients keep their folders under LocalApplicationData: a fresh one, away from the user's.
export XDG_DATA_HOME=$(mktemp -d)
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe"
mono "$runner" tests/Calbelia.Tests/bin/Debug/net48/Calbelia.Tests.dll -noshadow | tee "$XDG_DATA_HOME/out.txt"
summary=$(grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" "$XDG_DATA_HOME/out.txt" | tr -dc '0-9,' )
IFS=, read -r total errors failed skipped <<< "${summary:-0,1,0,0}"
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed"
[ "$((errors + failed))" -eq 0 ] && [ "$total" -gt 0 ]
