#!/bin/sh
# Runs the command line that the server passes as one argument (RunLinuxCommand) and prints its output.
exec sh -c "$1"
