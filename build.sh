#!/bin/bash
# Builds the four parts into bin/, the stand-ins under stubs/ and the tests.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
for m in stubs/*/Makefile; do if [ -f "$m" ]; then make -s -C "$(dirname "$m")"; fi; done
dotnet build all.slnx -nologo -v q -clp:ErrorsOnly
