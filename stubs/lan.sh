#!/bin/bash
# Stand-in for the LAN: runs the command it is given in a private network namespace with one
# Ethernet adapter (a veth pair, 192.0.2.10/24 on one end), so that the programs' broadcasts
# never reach this machine's own adapters. Usage: stubs/lan.sh COMMAND [ARGS...]
set -e
if [ "$1" != --inside ]; then exec unshare --user --map-root-user --net --mount "$0" --inside "$@"; fi
shift
# Mono reads adapter types and states from /sys/class/net: remount it for this namespace.
mount -t sysfs sysfs /sys
ip link set lo up
ip link add veth0 type veth peer name veth1
ip addr add 192.0.2.10/24 dev veth0
ip link set veth0 up
ip link set veth1 up
exec "$@"
