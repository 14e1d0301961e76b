#!/bin/sh
# Runs the command line that the server passes as one argument (the Linux tools command box) and prints its output
# and errors.
exec sh -c "$1" 2>&1
