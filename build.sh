#!/usr/bin/env bash
# Builds everything: the native stand-in, the program, the other stand-ins and the tests.
set -e
cd "$(dirname "$0")"
make -s -C stubs/detagger
dotnet build PaclinkAGW.sln -nologo -v q -clp:ErrorsOnly
