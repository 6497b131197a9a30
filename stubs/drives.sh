#!/usr/bin/env bash
# Stand-in for a Windows machine's set of fixed drives. Usage: stubs/drives.sh FOLDER... -- COMMAND...
# runs COMMAND (as root) in a private mount namespace whose only fixed drives are the FOLDERs, bound
# at /C, /D, ... in turn, on a copy-on-write overlay of "/"; writes into the drives reach the FOLDERs.
set -e
if [ -z "$DRIVES_ROOT" ]; then
  exec unshare -m env DRIVES_ROOT="$(mktemp -d)" "$0" "$@"
fi
r=$DRIVES_ROOT
mount -t tmpfs tmpfs "$r"
mkdir "$r/up" "$r/work" "$r/root"
mount -t overlay overlay -o "lowerdir=/,upperdir=$r/up,workdir=$r/work" "$r/root"
letters=(C D E F G H I J K L M N O P Q R S T U V W X Y Z)
n=0
while [ "$1" != "--" ]; do
  mkdir -p "$r/root/${letters[n]}"
  mount --bind "$(realpath "$1")" "$r/root/${letters[n]}"
  n=$((n + 1)); shift
done
shift
mount -t proc proc "$r/root/proc"
mount --rbind /dev "$r/root/dev"
mount --rbind /sys "$r/root/sys"
exec chroot "$r/root" env -u DRIVES_ROOT sh -c 'cd "$0" && exec "$@"' "$PWD" "$@"
