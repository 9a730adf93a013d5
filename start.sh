#!/usr/bin/env bash
# Starts the service as it is run here: the database stand-in in the background, the script-host
# stand-in installed, the folders of src/SuperULISAConfig.xml created, then mono-service in the
# foreground. Stop it with: kill -TERM $(cat /tmp/superulisa/SuperULISAService.lock)
set -e
cd "$(dirname "$0")"
dir=/tmp/superulisa
for project in src stubs/WScript stubs/SqlServer; do dotnet build -v q --nologo "$project"; done
mkdir -p $dir/bin $dir/Incoming $dir/ToLink $dir/FromLink $dir/ToLIS $dir/ToTPID $dir/FromTPID
# Mono looks up the literal name '\WScript.exe ' on PATH, then runs it with / for \ (see README).
for target in "$dir/bin/\\WScript.exe " "$dir/bin/WScript.exe " "/WScript.exe "; do
    install -m 755 stubs/WScript/bin/Debug/net48/WScript.exe "$target"
done
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 $dir/SuperULISA.db >> $dir/SqlServer.log 2>&1 &
trap "kill $!" EXIT
until (echo > /dev/tcp/127.0.0.1/14330) 2> /dev/null; do sleep 0.2; done
rm -f $dir/SuperULISAService.lock
cd src/bin/Debug/net48
PATH="$dir/bin:$PATH" MONO_IOMAP=all mono-service --debug -d:"$PWD" -l:$dir/SuperULISAService.lock SuperULISAService.exe
