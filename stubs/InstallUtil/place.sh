#!/bin/sh
# Puts the InstallUtil stand-in where the wrapper's fixed path points when it runs in directory $1
# (default: the current one): a file of the literal Windows name for File.Exists, and the same
# path with '/' for Process.Start.
set -e
stub=$(cd "$(dirname "$0")" && pwd)/InstallUtil.exe
cd "${1:-.}"
mkdir -p C:/Windows/Microsoft.NET/Framework/v4.0.30319
ln -sf "$stub" C:/Windows/Microsoft.NET/Framework/v4.0.30319/InstallUtil.exe
ln -sf "$stub" 'C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe'
