#!/usr/bin/env bash
# Builds everything, starts the Bmob server stand-in, runs all the tests against it and stops it.
set -eu
cd "$(dirname "$0")"
dotnet build vip.slnx
dotnet stubs/BmobServer/bin/Debug/net10.0/BmobServer.dll --urls http://127.0.0.1:5099 --Logging:LogLevel:Default=Warning & server=$!
trap 'kill $server' EXIT
until (: </dev/tcp/127.0.0.1/5099) 2>/dev/null; do sleep 0.2; done
BMOB_API_URL=http://127.0.0.1:5099 dotnet test --no-build vip.slnx
