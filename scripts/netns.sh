#!/usr/bin/env bash
# Makes (up) or removes (down) two network namespaces joined by a veth pair, so DHCP discovery's
# broadcasts stay between them and never reach the machine's own network:
#   dnc-srv  10.213.0.1  DHCP responder stand-in, notification-server stand-in
#   dnc-cli  10.213.0.2  the broker (or the test's probe) discovering servers
set -euo pipefail
case "${1:-up}" in
  up)
    ip netns del dnc-srv 2>/dev/null || true
    ip netns del dnc-cli 2>/dev/null || true
    ip netns add dnc-srv
    ip netns add dnc-cli
    ip link add veth-srv netns dnc-srv type veth peer name veth-cli netns dnc-cli
    ip -n dnc-srv addr add 10.213.0.1/24 dev veth-srv
    ip -n dnc-cli addr add 10.213.0.2/24 dev veth-cli
    for ns in dnc-srv dnc-cli; do
      ip -n $ns link set lo up
    done
    ip -n dnc-srv link set veth-srv up
    ip -n dnc-cli link set veth-cli up
    ip -n dnc-cli route add 255.255.255.255 dev veth-cli
    ;;
  down)
    ip netns del dnc-srv 2>/dev/null || true
    ip netns del dnc-cli 2>/dev/null || true
    ;;
esac
