#!/bin/sh
# Stand-in for the open-file driver's OFAUninstall.cmd: asks the driver stand-in (OFADriver.exe beside it) to uninstall.
exec mono "$(dirname "$0")/OFADriver.exe" uninstall
