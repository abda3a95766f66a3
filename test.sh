#!/usr/bin/env bash
# Builds the library and runs all its tests under Mono, with the stand-ins and servers they use.
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-complete libgdiplus xvfb xauth python3-pyftpdlib python3-aiosmtpd"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $packages
fi
export MONO_IOMAP=all
work=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; rm -rf "$work"' EXIT
# start PORT COMMAND...: runs a server in the background and waits until its port answers.
start() {
  local port=$1; shift
  "$@" >"$work/$port.log" 2>&1 &
  pids+=($!)
  for _ in $(seq 100); do (: </dev/tcp/127.0.0.1/"$port") 2>/dev/null && return; sleep 0.2; done
  cat "$work/$port.log"; return 1
}
dotnet build stubs/SqlServer -v q -nologo
start 14330 dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 sa 'Secret#1' "$work/sql"
dotnet build stubs/SmsGateway -v q -nologo
start 18080 dotnet stubs/SmsGateway/bin/Debug/net10.0/SmsGateway.dll 18080 ILS 'acme:Pa55:10,SMS_USERNAME:SMS_PASSWORD:1' '972:0.25,1:0.05' "$work/sms.pem"
# Mono trusts the SMS stand-in's certificate from a certificate store of the tests' own.
export XDG_CONFIG_HOME="$work/config"
cert-sync --quiet --user "$work/sms.pem"
export FTP_ROOT="$work/ftp" MAIL_DIR="$work/mail"
mkdir -p "$FTP_ROOT/in"
start 2121 /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -u tester -P 'Ftp#1' -d "$FTP_ROOT"
start 25 /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$MAIL_DIR"
# The mail relay fixed in Main.SendMail reaches the SMTP server through a private hosts file.
{ cat /etc/hosts; echo "127.0.0.1 mail.netvision.net.il"; } >"$work/hosts"
unshare -m sh -c 'mount --bind "$0" /etc/hosts && exec xvfb-run -a dotnet test tests/Tests.vbproj' "$work/hosts"
