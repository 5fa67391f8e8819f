#!/bin/bash
# Builds the site (src/ with the library and the sign-in stand-in) and the SQL Server stand-in.
set -e
cd "$(dirname "$0")"
dotnet build src/UICarryOverWeb.vbproj -nologo -v q
dotnet build stubs/SqlServerStandIn/SqlServerStandIn.vbproj -c Release -nologo -v q
