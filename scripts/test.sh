#!/bin/bash
# Builds every project, then runs the tests in a fresh network namespace (loopback alone) and
# process namespace, with the servers they talk to: the book service stand-in on 8731, the
# 001 site on 8080 and the 002 example site on 8081. All of them end when the tests end.
set -e
cd "$(dirname "$0")/.."
dotnet build Backend.slnx
unshare --net --pid --fork --mount-proc bash -c '
  set -e
  ip link set lo up
  mono stubs/BookService/bin/Debug/net48/BookService.exe 8731 &
  bash scripts/serve-site.sh 001_wd01vs/src 8080 &
  bash scripts/serve-site.sh 002_SearchModule/example 8081 &
  for url in http://127.0.0.1:8080/AmazonRssFeed.asmx/GetRSS http://127.0.0.1:8081/index.html; do
    for i in $(seq 60); do curl -sf -o /dev/null "$url" && break; sleep 1; done
  done
  xvfb-run -a dotnet test --no-build tests
  echo "Tests done; the servers stop."
'
