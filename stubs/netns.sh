#!/bin/sh
# Stand-in for the home network: runs the given command in a private network namespace that has
# only loopback, with multicast (SSDP's 239.255.255.250) routed to it, so nothing leaves this
# machine. Needs root (unshare -n). Usage: stubs/netns.sh COMMAND [ARGS...]
exec unshare -n sh -c 'ip link set lo up; ip link set lo multicast on; ip route add 239.0.0.0/8 dev lo src 127.0.0.1; exec "$@"' sh "$@"
