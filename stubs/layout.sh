#!/bin/bash
# Lays out the stand-ins of stubs/ where the handler finds them under Mono: the client and the
# upgrade loader where Process.Start runs them, and simsload.ini and the setup program under
# their Windows names in the working folder run/.
set -e
cd "$(dirname "$0")/.."
mkdir -p run "/Program Files/SIMS/SIMS .net" "/program files/sims/sims .net"
install stubs/started.sh "/Program Files/SIMS/SIMS .net/Pulsar.exe"
install stubs/started.sh "/program files/sims/sims .net/simsload.exe"
dotnet build stubs/setup -o stubs/setup/bin/out
cp stubs/simsload.ini 'run/c:\program files\sims\sims .net\simsload.ini'
cp stubs/setup/bin/out/SimsApplicationSetup.exe 'run/s:\sims\setups\simsapplicationsetup.exe'
