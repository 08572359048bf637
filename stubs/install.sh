#!/usr/bin/env bash
# Builds and installs this machine's stand-ins (run as root; needs gcc and Mono):
# - kernel32/: libkernel32.so, the Windows INI entry points that KHData declares.
set -e
here=$(cd "$(dirname "$0")" && pwd)
gcc -shared -fPIC -O2 -o /usr/local/lib/libkernel32.so "$here/kernel32/kernel32.c"
ldconfig
# - OleDb/: compiled into GalvoNix; its provider key, which KHData looks up under
#   HKEY_CLASSES_ROOT, goes into Mono's registry (key names are kept in lower case there).
mkdir -p /etc/mono/registry/ClassesRoot/sqloledb
