#!/bin/sh
# Stand-in for the open-file driver's OFAStart.cmd: asks the driver stand-in (OFADriver.exe beside it) to start.
exec mono "$(dirname "$0")/OFADriver.exe" start
