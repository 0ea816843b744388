#!/usr/bin/env bash
# ./build.sh              install what is missing, build everything, run every test
# ./build.sh onoff        start RemoteOnOff under Mono and Xvfb with its stand-ins
# ./build.sh remote       start Remote under Mono and Xvfb with its stand-ins
set -u
cd "$(dirname "$0")"
ROOT=$PWD
export DISPLAY=${DISPLAY:-:99} MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

install() {
  local need=""
  for c in mono:mono-complete Xvfb:xvfb xauth:xauth xdotool:xdotool openvpn:openvpn gcc:gcc; do
    command -v "${c%%:*}" >/dev/null || need="$need ${c#*:}"
  done
  if [ -n "$need" ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need fonts-wqy-microhei >/dev/null
  fi
}

# The update address's host name points at this machine, where a run serves the updates over
# HTTPS (stubs/updates), with a certificate that Mono trusts.
hosts() {
  grep -q " updates.example" /etc/hosts 2>/dev/null || echo "127.0.0.1 updates.example" >> /etc/hosts
  stubs/updates/start.sh --make-pki
}

xvfb() {
  xdpyinfo -display "$DISPLAY" >/dev/null 2>&1 || xdotool getmouselocation >/dev/null 2>&1 || {
    Xvfb "$DISPLAY" -screen 0 1280x1024x24 >/dev/null 2>&1 &
    sleep 2
  }
}

build() {
  dotnet build -v q -nologo stubs/WbemScripting/WbemScripting.vbproj &&
  dotnet build -v q -nologo tests/RemoteOnOff.Tests/RemoteOnOff.Tests.vbproj &&
  dotnet build -v q -nologo tests/Remote.Tests/Remote.Tests.csproj
}

# Lays what Remote needs from stubs/ beside Remote.exe: the INI calls of kernel32, the host
# programs it starts, and the VPN server stand-in's CA certificate for the client configuration.
layout_remote() {
  for f in upgrade.exe openvpn-2.3.6-x64.exe openvpn-2.3.6-x86.exe virtual-serial-port-control.msi; do
    cp stubs/host/record-run "$1/$f"
  done
  gcc -shared -fPIC -O2 -o "$1/libkernel32.so" stubs/kernel32/kernel32.c &&
  stubs/vpn/start.sh --make-pki && cp stubs/vpn/pki/ca.crt "$1/config/"
}

# Lays the WMI stand-in and a launcher named RemoteOnOff beside RemoteOnOff.exe. The launcher is
# Mono itself under the program's name, so that a second start finds the first by its process name.
layout_onoff() {
  cp stubs/WbemScripting/bin/Debug/net48/WbemScripting.dll stubs/WbemScripting/machines.txt "$1/"
  local m; m=$(readlink -f "$(command -v mono)")
  cmp -s "$m" "$1/RemoteOnOff" || cp "$m" "$1/RemoteOnOff"    # not over a running first start
  sed -i 's#<value>255.255.255.255</value>#<value>127.0.0.1</value>#' "$1/RemoteOnOff.exe.config"
}

runner() {
  local out
  out=$(mono --debug "$(dotnet nuget locals global-packages -l | sed "s/^[^:]*: //")/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe" "$1" -parallel none -noshadow 2>&1)
  echo "$out" | grep -v '^\s*$' | tail -40 >&2
  echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: [0-9]*, Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3/p' | tail -1
}

case "${1:-test}" in
  test)
    install; xvfb; hosts
    build || { echo "0 passed, 1 failed"; exit 1; }
    t=tests/RemoteOnOff.Tests/bin/Debug/net48
    layout_onoff "$t"; rm -f "$t/shutdown.log"
    layout_remote tests/Remote.Tests/bin/Debug/net48 || { echo "0 passed, 1 failed"; exit 1; }
    passed=0; failed=0
    for dll in "$t/RemoteOnOff.Tests.dll" tests/Remote.Tests/bin/Debug/net48/Remote.Tests.dll; do
      read -r total fail skip <<<"$(runner "$dll")"
      if [ "${total:-0}" -gt 0 ]; then
        passed=$((passed + total - fail - skip)); failed=$((failed + fail))
      else
        failed=$((failed + 1))    # the runner gave no summary
      fi
    done
    echo "$passed passed, $failed failed"
    [ "$failed" -eq 0 ]
    ;;
  onoff)
    install; xvfb
    dotnet build -v q -nologo src/App.vbproj && dotnet build -v q -nologo stubs/WbemScripting/WbemScripting.vbproj || exit 1
    layout_onoff src/bin/Debug/net48
    cd src/bin/Debug/net48 && exec ./RemoteOnOff RemoteOnOff.exe "${@:2}"
    ;;
  remote)
    install; xvfb; hosts
    r=src/Remote/bin/Debug/net48
    dotnet build -v q -nologo src/Remote/Remote.csproj && layout_remote $r || exit 1
    export PATH="$ROOT/stubs/route:$PATH"
    python3 stubs/server/server.py & server=$!
    stubs/vpn/start.sh > $r/vpn-server.log 2>&1 & vpn=$!
    trap 'kill $server $vpn 2>/dev/null' EXIT
    (cd $r && mono Remote.exe "${@:2}")
    ;;
esac
