#!/usr/bin/env python3
"""Stand-in for the management server and its field gateways (neither can be had here).

Management server on 127.0.0.1:60928, lormeRex's protocol: a request is MSG_HEAD_ST (tag AA BB,
version 1, type) and its body; a reply is the request's type | 0x80, then errorCode, dataLen
(little-endian) and data. Accounts ("account password") and gateways ("account id name sn ethip
state") are read from accounts.txt and gateways.txt in --dir (default: beside this file) at each
request, so that a run can change them.

Gateways: on MSG_CONNECT_VPN the named gateway connects to pcVpnIp:60944 and sends MSG_GW_ONLINE
with its SN; it keeps its link with MSG_KEEP_ALIVE every 10 s (as the PC does with this server;
the PC drops a link that is silent for about 26 s), prints "SN keep-alive answered" for each of
the PC's answers, answers the PC's keep-alives, appends each data message it receives to gateway-data.log
("SN 485|232 hex") in --dir, and closes its link on MSG_DISCONNECT_VPN. A run gives it bytes to send on
127.0.0.1:60929, a line "SN 485|232 hex" each (several hex: several messages, sent as one stream cut
in two at its middle); a line "SN drop" has it drop its link.

Options: --port, --data-port, --vpn-addr (the VPN server's address that MSG_GET_VPN_ADDR answers),
--silent-after N (stop answering after N seconds, to try the client's timeout), --verify FILE
(the VPN server stand-in's password check), --mute SN... (gateways that never come online).
"""
import argparse, hashlib, os, socket, struct, threading, time

HERE = os.path.dirname(os.path.abspath(__file__))  # --dir replaces it
(GW_ONLINE, PC_ONLINE, PC_OFFLINE, KEEP_ALIVE, UPDATE_GATEWAY, GET_VPN_ADDR, CONNECT_VPN,
 DISCONNECT_VPN, DATA_485, DATA_232) = 0, 2, 3, 4, 8, 9, 10, 11, 12, 13
OK, ERROR, ERROR_ACCOUNT = 0, 1, 3
GATEWAY_PORT = 60944
GATEWAY_KEEPALIVE_INTERVAL = 10
gateways_online = {}  # sn -> socket
lock = threading.Lock()


def cstr(b):
    return b.split(b"\0", 1)[0].decode()


def head(msg_type):
    return bytes([0xAA, 0xBB, 1, msg_type])


def reply(msg_type, err, data=b""):
    return head(msg_type | 0x80) + struct.pack("<BH", err, len(data)) + data


def read_table(name):
    path = os.path.join(HERE, name)
    if not os.path.exists(path):
        return []
    with open(path, encoding="utf-8") as f:
        return [l.split() for l in f if l.strip() and not l.startswith("#")]


def md5(s):
    return hashlib.md5(s.encode()).hexdigest()


def check_account(account, md5pwd):
    return any(r[0] == account and md5(r[1]) == md5pwd.lower() for r in read_table("accounts.txt") if len(r) == 2)


def gateway_records(account):
    data = b""
    for r in read_table("gateways.txt"):
        if len(r) == 6 and r[0] == account:
            _, gid, name, sn, ethip, state = r
            data += struct.pack("<I14s26s16sB", int(gid), name.encode(), sn.encode(), ethip.encode(), int(state))
    return data


def log_data(sn, kind, data):
    with lock, open(os.path.join(HERE, "gateway-data.log"), "a") as f:
        f.write("%s %s %s\n" % (sn, kind, data.hex()))


def gateway(sn, pc_ip):
    """One gateway: connects to the PC's VPN address and serves it until the link closes. Its
    own VPN address is 127.0.8.(100 + its id), a loopback address of its own."""
    gid = next((int(r[1]) for r in read_table("gateways.txt") if len(r) == 6 and r[3] == sn), 0)
    try:
        s = socket.create_connection((pc_ip, GATEWAY_PORT), timeout=5, source_address=("127.0.8.%d" % (100 + gid), 0))
    except OSError:
        return
    s.settimeout(None)
    with lock:
        gateways_online[sn] = s
    s.sendall(head(GW_ONLINE) + struct.pack("<8s26s34s16s", b"GW", sn.encode(), b"", b""))
    threading.Thread(target=keep_alive, args=(sn, s), daemon=True).start()
    try:
        while True:
            buf = s.recv(4096)
            if not buf:
                break
            while len(buf) >= 4:
                t = buf[3] & 0x7F
                if buf[3] & 0x80:                                   # a reply of the PC's
                    n = 7 + struct.unpack_from("<H", buf, 5)[0] if len(buf) >= 7 else len(buf)
                    if t == KEEP_ALIVE:
                        print(sn, "keep-alive answered", flush=True)
                elif t == KEEP_ALIVE:
                    s.sendall(reply(KEEP_ALIVE, OK))
                    n = 4
                elif t in (DATA_485, DATA_232) and len(buf) >= 10:
                    length = struct.unpack_from("<H", buf, 8)[0]
                    log_data(sn, "485" if t == DATA_485 else "232", buf[10:10 + length])
                    n = 10 + length
                else:
                    n = len(buf)
                buf = buf[n:]
    except OSError:
        pass
    with lock:
        if gateways_online.get(sn) is s:
            del gateways_online[sn]
    s.close()


def keep_alive(sn, s):
    """The gateway's side of its link's keep-alive, until the link is gone."""
    while True:
        time.sleep(GATEWAY_KEEPALIVE_INTERVAL)
        with lock:
            if gateways_online.get(sn) is not s:
                return
            try:
                s.sendall(head(KEEP_ALIVE))
            except OSError:
                return


def send_to_pc(sn, kind, messages):
    """Several messages go as one stream cut in two at its middle, 0.3 s apart, as TCP may
    deliver them: one read holds more than one message, and one message spans two reads."""
    with lock:
        s = gateways_online.get(sn)
    if s is None:
        return False
    t = DATA_485 if kind == "485" else DATA_232
    stream = b"".join(head(t) + struct.pack("<HHH", 1, 1, len(data)) + data for data in messages)
    if len(messages) > 1:
        s.sendall(stream[:len(stream) // 2])
        time.sleep(0.3)
        stream = stream[len(stream) // 2:]
    s.sendall(stream)
    return True


def data_port(port):
    """127.0.0.1:port takes lines "SN 485|232 hex [hex...]" and has that gateway send the bytes,
    a message for each hex, or "SN drop" and has it drop its link."""
    srv = socket.create_server(("127.0.0.1", port))
    while True:
        c, _ = srv.accept()
        with c, c.makefile("r") as f:
            for line in f:
                parts = line.split()
                if parts[1:] == ["drop"]:                           # the gateway drops its link
                    with lock:
                        s = gateways_online.pop(parts[0], None)
                    if s:
                        s.shutdown(socket.SHUT_RDWR)
                    c.sendall(b"OK\n" if s else b"OFFLINE\n")
                elif len(parts) >= 3:
                    ok = send_to_pc(parts[0], parts[1], [bytes.fromhex(h) for h in parts[2:]])
                    c.sendall(b"OK\n" if ok else b"OFFLINE\n")


def client(c, args):
    account = None
    started = time.time()
    try:
        while True:
            buf = c.recv(4096)
            if not buf:
                break
            if len(buf) < 4 or buf[0] != 0xAA or buf[1] != 0xBB:
                continue
            if args.silent_after is not None and time.time() - started > args.silent_after:
                continue
            t = buf[3]
            print(account or "-", t, flush=True)  # each request, for a run to follow
            if t == PC_ONLINE:
                _, name, pwd, _ = struct.unpack_from("<8s26s34s16s", buf, 4)
                if check_account(cstr(name), cstr(pwd)):
                    account = cstr(name)
                    c.sendall(reply(t, OK))
                else:
                    c.sendall(reply(t, ERROR_ACCOUNT))
            elif account is None:
                c.sendall(reply(t, ERROR))
            elif t == KEEP_ALIVE:
                c.sendall(reply(t, OK))
            elif t == UPDATE_GATEWAY:
                c.sendall(reply(t, OK, gateway_records(account)))
            elif t == GET_VPN_ADDR:
                c.sendall(reply(t, OK, args.vpn_addr.encode() + b"\0"))
            elif t == CONNECT_VPN:
                sn, _, pc_ip = (cstr(x) for x in struct.unpack_from("<26s16s16s", buf, 4))
                c.sendall(reply(t, OK))
                if sn not in args.mute:
                    threading.Thread(target=gateway, args=(sn, pc_ip), daemon=True).start()
            elif t == DISCONNECT_VPN:
                sn = cstr(struct.unpack_from("<26s", buf, 4)[0])
                with lock:
                    s = gateways_online.pop(sn, None)
                if s:
                    s.shutdown(socket.SHUT_RDWR)
                c.sendall(reply(t, OK))
            elif t == PC_OFFLINE:
                c.sendall(reply(t, OK))
                break
    except OSError:
        pass
    c.close()


def main():
    global HERE
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=60928)
    p.add_argument("--data-port", type=int, default=60929)
    p.add_argument("--vpn-addr", default="127.0.0.1")
    p.add_argument("--silent-after", type=float)
    p.add_argument("--mute", nargs="*", default=[], help="gateways (SN) that never come online")
    p.add_argument("--dir", default=HERE)
    p.add_argument("--verify", help="openvpn's via-file: exit 0 when its account and password fit")
    args = p.parse_args()
    HERE = args.dir
    if args.verify:
        with open(args.verify) as f:
            account, pwd = (f.read().split("\n") + ["", ""])[:2]
        raise SystemExit(0 if check_account(account, pwd) else 1)
    threading.Thread(target=data_port, args=(args.data_port,), daemon=True).start()
    srv = socket.create_server(("127.0.0.1", args.port))
    while True:
        c, _ = srv.accept()
        threading.Thread(target=client, args=(c, args), daemon=True).start()


if __name__ == "__main__":
    main()
