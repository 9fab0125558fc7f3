#!/bin/sh
# Stand-in for the setup's SetTrust.Bat, which gives a server host or web site trust on Windows.
# No such trust setting exists here: it records the host or address given in SetTrust.log beside it.
echo "$1" >> "$(dirname "$0")/SetTrust.log"
