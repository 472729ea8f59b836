#!/usr/bin/env python3
"""Stand-in for the till: asks PosSync to sync over the named pipe "syncAll" and prints the answer
("True" when PosSync's upload and download both succeeded, else "False"). Under Mono the pipe is
the Unix socket /tmp/CoreFxPipe_syncAll."""
import socket

with socket.socket(socket.AF_UNIX, socket.SOCK_STREAM) as pipe:
    pipe.connect('/tmp/CoreFxPipe_syncAll')
    print(pipe.makefile(encoding='utf-8-sig').readline().strip())
