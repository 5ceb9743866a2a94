# Stand-in for the data-logging equipment and the biometric door readers (README).
# equipment.py <folder> <port> modbus:<address>... reader:<address>...
# For each modbus:<address> it serves Modbus TCP on <address>:<port>: function 3 reads holding
# registers from address 1 (unit 1), one signed 16-bit value each, taken from the comma list in
# <folder>/<address>.registers at each request (missing values read 0). For each reader:<address>
# it answers each connection on <address>:<port> with the line in <folder>/<address>.access,
# "UserCode,UserName", its latest access.
import os
import socketserver
import struct
import sys
import threading

folder, port = sys.argv[1], int(sys.argv[2])


def given(address, suffix):
    try:
        with open(os.path.join(folder, address + suffix)) as values:
            return values.read().strip()
    except FileNotFoundError:
        return ""


class Modbus(socketserver.BaseRequestHandler):
    def handle(self):
        while True:
            request = self.request.recv(12)
            if len(request) < 12:
                return
            transaction, _, _, unit, function, start, count = struct.unpack(">HHHBBHH", request)
            values = [int(value) for value in given(self.server.address, ".registers").split(",") if value.strip()]
            if function == 3:
                registers = [values[n] if n < len(values) else 0 for n in range(start, start + count)]
                pdu = struct.pack(">BB%dh" % count, function, 2 * count, *registers)
            else:
                pdu = struct.pack(">BB", function | 0x80, 1)
            self.request.sendall(struct.pack(">HHHB", transaction, 0, len(pdu) + 1, unit) + pdu)


class Reader(socketserver.BaseRequestHandler):
    def handle(self):
        self.request.sendall((given(self.server.address, ".access") + "\r\n").encode())


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer.daemon_threads = True
servers = []
for argument in sys.argv[3:]:
    kind, address = argument.split(":")
    server = socketserver.ThreadingTCPServer((address, port), Modbus if kind == "modbus" else Reader)
    server.address = address
    servers.append(threading.Thread(target=server.serve_forever))
for server in servers:
    server.start()
