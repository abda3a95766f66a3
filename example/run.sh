#!/usr/bin/env bash
# Starts the SQL Server stand-in, makes a small database "shop" and prints a report of it as CSV
# and as HTML with the example program.
set -euo pipefail
cd "$(dirname "$0")/.."
command -v sqlite3 >/dev/null || { apt-get update -q && apt-get install -y -q sqlite3; }
data=$(mktemp -d)
sqlite3 "$data/shop.db" "create table orders (customer nvarchar(30), qty int, total money);
  insert into orders values ('Dana', 2, 19.9), ('Dana', 1, 5), ('Yossi', 4, 42.5);"
dotnet build stubs/SqlServer -v q -nologo >/dev/null
dotnet build example -v q -nologo >/dev/null
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14331 sa 'Secret#1' "$data" >/dev/null &
trap 'kill $!; rm -rf "$data"' EXIT
for _ in $(seq 100); do (: </dev/tcp/127.0.0.1/14331) 2>/dev/null && break; sleep 0.2; done
query="select customer, qty, total from orders order by customer"
mono example/bin/Debug/net48/Example.exe 127.0.0.1,14331 shop sa 'Secret#1' "$query"
mono example/bin/Debug/net48/Example.exe 127.0.0.1,14331 shop sa 'Secret#1' "$query" --html
