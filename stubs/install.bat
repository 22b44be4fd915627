: Stand-in for the install script of the service and the Windows service manager behind it,
: run through stubs/cmd. Line 9 holds the name of the service and line 10 its path, where
: Instance.vb reads and writes them. /u records "removed <name>" and /i records
: "installed <name> <path>" in services.txt in the current folder.
:
:
:
:
set svcName="Galmelio Mais - Update Service"
set svcFullPath="GalmelioUpdater.Service.exe"
case "$1" in
  /u) printf 'removed %s\n' "$svcName" >> services.txt ;;
  /i) printf 'installed %s %s\n' "$svcName" "$svcFullPath" >> services.txt ;;
esac
