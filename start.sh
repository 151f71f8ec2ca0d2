#!/bin/bash
# Starts DayEndMail with its stand-ins, under Xvfb where there is no display.
. "$(dirname "$0")/stubs/up.sh"
cd "$out/app"
if [ -z "$DISPLAY" ]; then on_display DayEndMail.exe; else exec mono DayEndMail.exe; fi
