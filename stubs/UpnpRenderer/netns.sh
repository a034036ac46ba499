# Stand-in network for the UPnP renderer stand-in: makes the network namespace tsnet (or $1) with only loopback up and multicast routed on it, so SSDP searches stay on this machine. Needs root and iproute2; running it again changes nothing.
#   bash stubs/UpnpRenderer/netns.sh && ip netns exec tsnet <command>
set -eu
NS="${1:-tsnet}"
ip netns list | grep -qw "^$NS" || ip netns add "$NS"
ip -n "$NS" link set lo up
ip -n "$NS" link set lo multicast on
ip -n "$NS" route replace 239.0.0.0/8 dev lo src 127.0.0.1
# Only loopback lives in the namespace; refuse to go on if anything else is up there.
if ip -n "$NS" -o link show up | grep -vq ": lo:"; then echo "netns $NS has other links up" >&2; exit 1; fi
