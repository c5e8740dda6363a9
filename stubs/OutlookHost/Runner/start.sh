#!/usr/bin/env bash
# Starts the program: the service stand-in on 127.0.0.1, the add-in's settings in the user's registry
# (Mono's file store: CR_Domain pointing at the stand-in, its token, the user) and its local store's
# folder (ZenmeTro/DB in the user's application data), as its installer leaves them, then the stand-in Outlook
# loading the add-in under Xvfb. Type the runner's commands on standard input, one a line ("quit" ends).
# Usage: bash stubs/OutlookHost/Runner/start.sh [user@domain]
# Environment: PORT (default: a free one), DATA (the stand-in's data folder; default: a new temp folder),
# TOKEN (default: the stand-in's default api token).
set -euo pipefail
root="$(cd "$(dirname "$0")/../../.." && pwd)"
cd "$root"
user="${1:-user@example.test}"
port="${PORT:-$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')}"
data="${DATA:-$(mktemp -d)}"
export MONO_IOMAP=all no_proxy=127.0.0.1,localhost NO_PROXY=127.0.0.1,localhost

for project in stubs/ServiceStandIn/ServiceStandIn.csproj 007_ZenmeTro/src/ZenmeTro.vbproj stubs/OutlookHost/Runner/OutlookRunner.csproj; do
  dotnet build "$project" -nologo -v q -clp:"ErrorsOnly;NoSummary" >&2
done

# The stand-in stops when this process (the runner, after exec) is gone.
mono stubs/ServiceStandIn/bin/Debug/net48/ServiceStandIn.exe "$port" "$data" $$ >&2 &
for _ in $(seq 50); do
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
  sleep 0.2
done

ZT_DOMAIN="http://127.0.0.1:$port/" ZT_TOKEN="${TOKEN:-local-token}" ZT_USER="$user" csharp -e '
using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Zenbetra\ZenmeTro")) {
  key.SetValue("CR_Domain", Environment.GetEnvironmentVariable("ZT_DOMAIN"));
  key.SetValue("CR_Token", Environment.GetEnvironmentVariable("ZT_TOKEN"));
  key.SetValue("UserName", Environment.GetEnvironmentVariable("ZT_USER"));
}
System.IO.Directory.CreateDirectory(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenmeTro", "DB"));'

exec xvfb-run -a mono stubs/OutlookHost/Runner/bin/Debug/net48/OutlookRunner.exe 007_ZenmeTro/src/bin/Debug/net48/ZenmeTro.dll "$user"
