#!/usr/bin/python3
"""Stand-in for the PLC, a device that can't be had here: a Modbus TCP server on 127.0.0.1.

Usage: stubs/plc.py [port]   (502 when no port is given)

Debian's python3-pymodbus does the Modbus work. Coils, discrete inputs, input registers and holding
registers all start at zero and keep what is written; offsets are the protocol's (zero_mode), so
register 404098 of the window is holding register offset 4097. It answers as unit 1, the window's
station; a request for another unit gets the exception reply a gateway gives.
"""
import sys

from pymodbus.datastore import ModbusSequentialDataBlock, ModbusServerContext, ModbusSlaveContext
from pymodbus.server import StartTcpServer


def main():
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 502
    tables = {name: ModbusSequentialDataBlock.create() for name in ("di", "co", "hr", "ir")}
    store = ModbusSlaveContext(zero_mode=True, **tables)
    StartTcpServer(context=ModbusServerContext(slaves={1: store}, single=False), address=("127.0.0.1", port))


if __name__ == "__main__":
    main()
