#!/usr/bin/env python3
"""Stand-in for a GPS receiver on a serial port. Makes the device COM<n> (a FIFO) in FOLDER and
writes to it, once a second, an NMEA 0183 RMC and a GGA sentence with their checksums for each
position of POSITIONS in turn (lines of latitude, longitude in degrees and altitude in metres);
the last position repeats until it is stopped.
Usage: gps-receiver.py FOLDER N POSITIONS"""
import datetime, os, sys, time

folder, port, positions = sys.argv[1:4]
device = os.path.join(folder, "COM" + port)
if not os.path.exists(device):
    os.mkfifo(device)
points = [tuple(map(float, line.split())) for line in open(positions) if line.strip()]


def sentence(body):
    check = 0
    for c in body:
        check ^= ord(c)
    return "$%s*%02X\r\n" % (body, check)


def coordinate(value, width, positive, negative):
    degrees = int(abs(value))
    minutes = (abs(value) - degrees) * 60
    return "%0*d%07.4f,%s" % (width, degrees, minutes, positive if value >= 0 else negative)


i = 0
while True:
    try:
        with open(device, "w") as out:
            while True:
                lat, lon, alt = points[min(i, len(points) - 1)]
                now = datetime.datetime.utcnow()
                at = now.strftime("%H%M%S.00")
                where = coordinate(lat, 2, "N", "S") + "," + coordinate(lon, 3, "E", "W")
                out.write(sentence("GPRMC,%s,A,%s,0.0,0.0,%s,," % (at, where, now.strftime("%d%m%y"))))
                out.write(sentence("GPGGA,%s,%s,1,08,0.9,%.1f,M,0.0,M,," % (at, where, alt)))
                out.flush()
                i += 1
                time.sleep(1)
    except BrokenPipeError:
        time.sleep(1)
