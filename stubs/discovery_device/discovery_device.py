#!/usr/bin/env python3
"""Stand-in for a network device that answers UDP discovery, for the project's test network only.

It listens on UDP 30718 and answers each discover telegram (first byte 0x10) with a 16-byte
header (0x90 first, no '<' byte) and the XML that NetTools.Devicediscovery reads, describing its
own interface: address, mask and MAC. The reply goes to the sender on port 30718; telegrams of
other kinds get no answer. Usage: discovery_device.py INTERFACE
"""
import fcntl
import socket
import struct
import sys

PORT = 30718
SIOCGIFADDR, SIOCGIFNETMASK, SIOCGIFHWADDR = 0x8915, 0x891B, 0x8927


def interface(name):
    """Address, mask and MAC of the named interface."""
    with socket.socket(socket.AF_INET, socket.SOCK_DGRAM) as s:
        request = struct.pack("256s", name.encode()[:15])
        address = socket.inet_ntoa(fcntl.ioctl(s, SIOCGIFADDR, request)[20:24])
        mask = socket.inet_ntoa(fcntl.ioctl(s, SIOCGIFNETMASK, request)[20:24])
        mac = fcntl.ioctl(s, SIOCGIFHWADDR, request)[18:24]
    return address, mask, mac


def reply(address, mask, mac):
    # The MAC is written in lower case without leading zeros, as some devices do.
    items = [("IPAddress", address), ("IPMask", mask), ("IPGateway", "0.0.0.0"),
             ("HostPortNo", "2112"), ("DeviceType", "StandIn_Scanner"),
             ("FirmwareVersion", "1.0.0"), ("SerialNumber", "12345678"),
             ("OrderNumber", "1000001"), ("LocationName", "test network"),
             ("HasDHCPClient", "TRUE")]
    xml = '<?xml version="1.0" encoding="UTF-8"?>\n<NetScanResult MACAddr="%s">\n' % ":".join("%x" % b for b in mac)
    xml += "".join('<Item key="%s" value="%s"/>\n' % item for item in items)
    xml += '<Item key="DHCPClientEnabled" value="FALSE" readonly="TRUE"/>\n</NetScanResult>'
    while True:
        header = bytes([0x90, 0]) + struct.pack(">H", len(xml)) + mac + bytes(6)
        if b"<" not in header:
            return header + xml.encode("ascii")
        xml += " "


def main():
    address, mask, mac = interface(sys.argv[1])
    answer = reply(address, mask, mac)
    with socket.socket(socket.AF_INET, socket.SOCK_DGRAM) as s:
        s.bind(("0.0.0.0", PORT))
        while True:
            data, sender = s.recvfrom(65535)
            if data[:1] == b"\x10":
                s.sendto(answer, (sender[0], PORT))


if __name__ == "__main__":
    main()
