#!/bin/sh
# Stand-in for the open-file driver's OFAInstall.cmd: asks the driver stand-in (OFADriver.exe beside it) to install.
exec mono "$(dirname "$0")/OFADriver.exe" install
