#!/bin/bash
# Test helper: a test network of the project's own, so that broadcast, ping and ARP never reach
# this machine's network. Two network namespaces joined by a veth pair on a /24: "host", where
# the given command runs, and "device", where the discovery device stand-in answers. Each
# adapter also holds its IPv6 link-local address. Everything is removed again on exit.
# Usage (as root): tests/testbed.sh COMMAND...
set -u
HOST_IP=198.51.100.1 DEVICE_IP=198.51.100.2 UNUSED_IP=198.51.100.77
DEVICE_MAC=00:06:77:5a:17:01
cd "$(dirname "$0")/.."

cleanup() {
    ip netns pids device 2>/dev/null | xargs -r kill 2>/dev/null
    ip netns pids host 2>/dev/null | xargs -r kill 2>/dev/null
    ip netns del host 2>/dev/null
    ip netns del device 2>/dev/null
}
trap cleanup EXIT
cleanup
set -e
for ns in host device; do
    ip netns add $ns
    ip -n $ns link set lo up
done
ip link add veth-host netns host type veth peer name veth-device netns device
ip -n device link set veth-device address $DEVICE_MAC
ip -n host addr add $HOST_IP/24 dev veth-host
ip -n device addr add $DEVICE_IP/24 dev veth-device
ip -n host link set veth-host up
ip -n device link set veth-device up
ip -n host route add default via $DEVICE_IP

ip netns exec device python3 stubs/discovery_device/discovery_device.py veth-device &
for i in $(seq 50); do
    ip netns exec device ss -Hunl "sport = :30718" | grep -q 30718 && break
    sleep 0.1
done
set +e
TESTBED_HOST_IP=$HOST_IP TESTBED_DEVICE_IP=$DEVICE_IP TESTBED_UNUSED_IP=$UNUSED_IP ip netns exec host "$@"
