#!/bin/sh
# Stand-in for cmd.exe, which the module starts as "cmd.exe /c COMMAND ARGUMENTS" through VB's Shell;
# the stubs build copies it beside the assemblies as cmd.exe. Windows paths get "/" for "\". copy and
# move copy or move the file to the path or folder given; any other command is started as a program.
[ "$1" = /c ] || [ "$1" = /C ] && shift
for argument; do
    set -- "$@" "$(printf '%s' "$argument" | tr '\\' /)"
    shift
done
command=$1
shift
case $(printf '%s' "$command" | tr '[:upper:]' '[:lower:]') in
copy) exec cp -f "$@" ;;
move) exec mv -f "$@" ;;
*) exec "$command" "$@" ;;
esac
