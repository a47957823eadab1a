#!/bin/sh
# Stand-in for the SIMS .net client (Pulsar.exe) and its upgrade loader (simsload.exe): records
# its name and each argument in started.log in the working folder, and does nothing else.
{ printf '%s' "${0##*/}"; for a; do printf ' [%s]' "$a"; done; echo; } >> started.log
