#!/bin/bash
# Stand-in setup for what Windows does by itself: runs .bat files through stubs/cmd (binfmt_misc,
# as cmd.exe would) and points support.example, the support API's host, at this machine.
set -e
cmd=$(cd "$(dirname "$0")" && pwd)/cmd
reg=/proc/sys/fs/binfmt_misc
[ -e $reg/register ] || mount -t binfmt_misc binfmt_misc $reg
[ -e $reg/bat ] && echo -1 > $reg/bat
echo ":bat:E::bat::$cmd:" > $reg/register
grep -q ' support.example$' /etc/hosts || echo '127.0.0.1 support.example' >> /etc/hosts
