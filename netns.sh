#!/bin/bash
# The private network the dashboard runs in: two network namespaces joined by a veth pair, so its
# discovery broadcasts and all its device traffic stay inside them.
#   netns.sh up | down       make (harmless if they exist) or remove PREFIX-app (10.77.0.1/24) and
#                            PREFIX-dev (10.77.0.2/24 and 10.77.0.3/24, one address per device stand-in)
#   netns.sh app|dev CMD...  run CMD in one of them
# PREFIX is $DASH_NET, default "welrovan". Needs root and iproute2.
set -eu
p=${DASH_NET:-welrovan}
case "${1:-}" in
up)
    if ! ip netns list | grep -qw "$p-app"; then
        ip netns add "$p-app"
        ip netns add "$p-dev"
        ip -n "$p-app" link add v0 type veth peer name v1 netns "$p-dev"
        ip -n "$p-app" addr add 10.77.0.1/24 dev v0
        ip -n "$p-dev" addr add 10.77.0.2/24 dev v1
        ip -n "$p-dev" addr add 10.77.0.3/24 dev v1
        for n in app dev; do ip -n "$p-$n" link set lo up; done
        ip -n "$p-app" link set v0 up
        ip -n "$p-dev" link set v1 up
    fi ;;
app) shift; exec ip netns exec "$p-app" "$@" ;;
dev) shift; exec ip netns exec "$p-dev" "$@" ;;
down) ip netns del "$p-app" 2>/dev/null || true; ip netns del "$p-dev" 2>/dev/null || true ;;
*) echo "usage: netns.sh up|down|app CMD...|dev CMD..." >&2; exit 2 ;;
esac
