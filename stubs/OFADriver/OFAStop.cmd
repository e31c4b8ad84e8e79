#!/bin/sh
# Stand-in for the open-file driver's OFAStop.cmd: asks the driver stand-in (OFADriver.exe beside it) to stop.
exec mono "$(dirname "$0")/OFADriver.exe" stop
