#!/bin/sh
# Stand-in for the serial device that MPQComm talks to: Debian's socat makes a
# pseudo-terminal at the path given as the first argument and loops it back, like a
# loopback plug on a real port, so what is written to it is read back. Runs until stopped.
exec socat pty,raw,echo=0,link="${1:?usage: serial-loopback.sh PORT-PATH}" pipe
