#!/usr/bin/env bash
# Builds libgdiplus from Debian's own source package with Cairo text (no Pango) into $prefix, and
# writes $prefix/mono-config: Mono's config with libgdiplus pointing at that build. Debian 12's
# libgdiplus draws text through Pango, which never sees a font added to a PrivateFontCollection,
# so the tray's Open Sans text would show as boxes and Settings would not open.
# Run the tray and its tests with MONO_CONFIG=$prefix/mono-config. Does nothing when already built.
set -euo pipefail
prefix=${1:-/opt/libgdiplus-cairo}
[[ -f "$prefix/mono-config" ]] && exit 0
export DEBIAN_FRONTEND=noninteractive

# Debian's source packages: the machine's own entries, as deb-src, in a file of their own.
sed 's/^Types:.*/Types: deb-src/' /etc/apt/sources.list.d/debian.sources > /etc/apt/sources.list.d/debian-src.sources
apt-get update
apt-get install -y dpkg-dev build-essential pkg-config libglib2.0-dev libx11-dev libxt-dev libfontconfig1-dev \
  libfreetype6-dev libxft-dev libpng-dev libjpeg-dev libtiff-dev libgif-dev libexif-dev libcairo2-dev

work=$(mktemp -d)
trap 'rm -rf "$work"' EXIT
cd "$work"
apt-get source libgdiplus
cd libgdiplus-*/
./configure --prefix="$prefix" | tee configure.out
grep -q '\* Text = cairo' configure.out || { echo "libgdiplus: configure did not choose Cairo text" >&2; exit 1; }
sed -i 's/-Werror//' src/Makefile
make -C src
make -C src install
sed "s|target=\"libgdiplus.so.0\"|target=\"$prefix/lib/libgdiplus.so.0\"|" /etc/mono/config > "$prefix/mono-config"
