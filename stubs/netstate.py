"""Part of the stand-ins for the Windows programs netsh and ipconfig: the current interface
configuration that both work on, kept as JSON in the file that NETSH_STATE names. No file means
one interface on DHCP."""
import json
import os
import sys

PATH = os.environ["NETSH_STATE"]


def load():
    if not os.path.exists(PATH):
        return {"name": "Local Area Connection", "source": "dhcp", "dns": "dhcp"}
    with open(PATH) as f:
        return json.load(f)


def save(state):
    with open(PATH, "w") as f:
        json.dump(state, f)


def write(lines):
    """Writes lines to standard output with CR LF ends, as the Windows programs do."""
    sys.stdout.write("".join(line + "\r\n" for line in lines))
