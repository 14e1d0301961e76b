#!/bin/sh
# Plays the audio file given on this machine's sound device (the server runs it from the install root).
exec ffplay -nodisp -autoexit -loglevel quiet "$1"
