# Stand-in for a GSM modem (README), behind the pseudo-terminal that start.sh links: answers the
# AT commands of text-mode sending on stdin/stdout and appends each message to the file given as
# the argument, as "number<TAB>text".
import os
import sys

count = 0
number = ""
buffer = b""
while True:
    data = os.read(0, 1024)
    if not data:
        break
    buffer += data
    while True:
        if buffer.startswith(b"AT") and b"\r" in buffer:
            line, buffer = buffer.split(b"\r", 1)
            if line.startswith(b"AT+CMGS="):
                number = line[8:].strip(b'"').decode()
                os.write(1, b"\r\n> ")
            else:
                os.write(1, b"\r\nOK\r\n")
        elif not buffer.startswith(b"AT") and b"\x1a" in buffer:
            text, buffer = buffer.split(b"\x1a", 1)
            with open(sys.argv[1], "a") as messages:
                messages.write(number + "\t" + text.decode() + "\n")
            count += 1
            os.write(1, b"\r\n+CMGS: %d\r\n\r\nOK\r\n" % count)
        else:
            break
