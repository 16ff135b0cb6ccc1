#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb, the Latin-1 locale), builds every project and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
command -v localedef >/dev/null || need+=(locales)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
locale -a | grep -qi '^en_US.iso88591$' || localedef -i en_US -f ISO-8859-1 en_US.ISO-8859-1
# Encryption.vb's bytes round-trip only through a single-byte default encoding.
export LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1 MONO_IOMAP=all
dotnet build CompanyLookupContacts.slnx
# -noreset keeps the X server up between the test processes, so the second one can open the display.
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test CompanyLookupContacts.slnx --no-build -m:1
