#!/usr/bin/env bash
# Sets up this (Linux, Mono) host as the program finds a Windows machine without Office: Mono's
# registry answers a missing key with the caller's default text, so the Excel key is created with
# an empty path, which the program reads as "Excel not installed" (Helper.IsOffice64Bit).
set -eu
key="/etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion/app paths/excel.exe"
if [ ! -f "$key/values.xml" ]; then
  mkdir -p "$key"
  printf '<values>\n<value name="Path" type="string"/>\n</values>\n' > "$key/values.xml"
fi
