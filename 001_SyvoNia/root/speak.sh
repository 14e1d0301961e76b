#!/bin/sh
# Speaks its argument on this machine's sound device (the server runs it from the install root).
exec espeak-ng -- "$*"
