#!/usr/bin/env bash
# Starts the program: the service stand-in on 127.0.0.1, the add-in's settings in the user's registry
# (Mono's file store: CR_Domain pointing at the stand-in, its token, the user) and its local store's
# folder (ZenmeTro/DB in the user's application data), as its installer leaves them, then the stand-in Outlook
# loading the add-in under Xvfb. Type the runner's commands on standard input, one a line ("quit" ends).
# Usage: bash stubs/OutlookHost/Runner/start.sh [user@domain]
# Environment: PORT (default: a free one), DATA (the stand-in's data folder; default: a new temp folder),
# TOKEN (default: the stand-in's default api token), LDIF (users and groups, an LDIF file, for the stand-in
# directory and Outlook's address list; see README).
set -euo pipefail
ldif="${LDIF:+$(realpath "$LDIF")}"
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

# The stand-in directory (stubs/ldap), where port 389 can be had (as root), on the first 127.0.0.x where it is
# free, loaded with LDIF (else only its base entry); it stops when the runner is gone. The add-in binds to it
# without a server name, as on a machine in a domain: LDAP://RootDSE, then LDAP://<defaultNamingContext>, both of
# which Mono takes for host names; nss_wrapper's hosts file points them at it (README: why not HOSTALIASES).
suffix="${LDAP_SUFFIX:-dc=zen,dc=test}"
if [ -z "$ldif" ]; then
  ldif="$data/directory.ldif"
  dc="${suffix%%,*}"
  printf 'dn: %s\nobjectClass: dcObject\nobjectClass: organization\no: %s\ndc: %s\n' "$suffix" "${dc#*=}" "${dc#*=}" > "$ldif"
else
  export GAL_LDIF="${GAL_LDIF:-$ldif}"
fi
directory=
for i in $(seq 20); do
  rm -rf "$data/ldap$i"
  if slapd=$(bash stubs/ldap/start.sh "$data/ldap$i" "127.0.0.$i" 389 "$ldif" 2>/dev/null); then
    (trap '' HUP INT TERM; while kill -0 $$; do sleep 1; done; kill "$slapd") >/dev/null 2>&1 </dev/null &
    directory="127.0.0.$i"
    echo "$directory RootDSE $suffix" > "$data/hosts"
    export LD_PRELOAD=libnss_wrapper.so NSS_WRAPPER_HOSTS="$data/hosts"
    break
  fi
done
echo "stand-in directory $suffix: ${directory:-not started (port 389 needs root; see $data/ldap1/*.log), lists expand from the address list of Outlook}" >&2

ZT_DOMAIN="http://127.0.0.1:$port/" ZT_TOKEN="${TOKEN:-local-token}" ZT_USER="$user" csharp -e '
using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Zenbetra\ZenmeTro")) {
  key.SetValue("CR_Domain", Environment.GetEnvironmentVariable("ZT_DOMAIN"));
  key.SetValue("CR_Token", Environment.GetEnvironmentVariable("ZT_TOKEN"));
  key.SetValue("UserName", Environment.GetEnvironmentVariable("ZT_USER"));
}
new System.IO.DirectoryInfo(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenmeTro", "DB")).Create();'

exec xvfb-run -a mono stubs/OutlookHost/Runner/bin/Debug/net48/OutlookRunner.exe 007_ZenmeTro/src/bin/Debug/net48/ZenmeTro.dll "$user"
