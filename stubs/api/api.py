#!/usr/bin/env python3
"""IoT API stand-in: serves POST /api/Deviceinfoes/GetOrUpdateDevice for NT530 and NT318.

Usage: python3 api.py [PORT] [STATE.json] [CERT.pem KEY.pem]   (default port 8086, memory only)
With a certificate and key it serves HTTPS, as the tools ask for it.
Get or create: the same Mcu_Uuid always gets the same ClientId and SecretKey; a new one gets
the next ClientId (from 1001) and a new 16-digit key. An empty Mcu_Uuid gets IsOk false.
"""
import json, secrets, ssl, sys, threading, time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

PATH = "/api/Deviceinfoes/GetOrUpdateDevice"
PORT = int(sys.argv[1]) if len(sys.argv) > 1 else 8086
STATE = sys.argv[2] if len(sys.argv) > 2 else None
CERT = sys.argv[3:5] if len(sys.argv) > 4 else None
LOCK = threading.Lock()
DEVICES = {}  # Mcu_Uuid -> DeviceInfo dict
if STATE:
    try:
        with open(STATE, encoding="utf-8") as f:
            DEVICES = json.load(f)
    except (OSError, ValueError):
        DEVICES = {}


def as_int(value):
    if value is None:
        return None
    try:
        return int(str(value).strip())
    except ValueError:
        return 0


def get_or_create(mcu_uuid, machine_type, brand_id):
    with LOCK:
        dev = DEVICES.get(mcu_uuid)
        now = int(time.time())
        stamp = time.strftime("%Y-%m-%d %H:%M:%S", time.localtime(now))
        if dev is None:
            client_id = max([d["ClientId"] for d in DEVICES.values()], default=1000) + 1
            key = str(secrets.randbelow(9) + 1) + "".join(str(secrets.randbelow(10)) for _ in range(15))
            dev = {"ClientId": client_id, "MachineType": machine_type or 0, "Uuid": mcu_uuid,
                   "OrderNo": "", "ProductId": 0, "DeviceName": "", "SecretKey": key,
                   "CreateTimeStr": stamp, "CreateTimeUnix": now,
                   "UpdateTimeStr": stamp, "UpdateTimeUnix": now, "HotelCode": None,
                   "Remark": "", "ExcelFileName": None, "ExcelBatchFlag": 0,
                   "ClientStatus": None, "IsDelete": False, "BrandId": brand_id or 0,
                   "McuUuid": mcu_uuid}
            DEVICES[mcu_uuid] = dev
        else:
            dev.update(UpdateTimeStr=stamp, UpdateTimeUnix=now)
            dev.update({k: v for k, v in (("MachineType", machine_type), ("BrandId", brand_id)) if v is not None})
        if STATE:
            with open(STATE, "w", encoding="utf-8") as f:
                json.dump(DEVICES, f, ensure_ascii=False, indent=1)
        return dict(dev)


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, obj):
        body = json.dumps(obj, ensure_ascii=False).encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_POST(self):
        if self.path.split("?")[0].rstrip("/") != PATH:
            return self.reply(404, {"IsOk": False, "Message": "Not found", "Status": 404})
        raw = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        try:
            req = json.loads(raw.decode("utf-8-sig") or "{}")
        except ValueError:
            req = None
        uuid = str(req.get("Mcu_Uuid") or "").strip() if isinstance(req, dict) else ""
        if not uuid:
            return self.reply(200, {"IsOk": False, "Message": "Mcu_Uuid is required",
                                    "Status": 400, "Response": None})
        dev = get_or_create(uuid, as_int(req.get("MachineType")), as_int(req.get("Brandld")))
        self.reply(200, {"IsOk": True, "Message": "OK", "Status": 200, "Response": dev})

    def do_GET(self):
        self.reply(404, {"IsOk": False, "Message": "Not found", "Status": 404})


if __name__ == "__main__":
    server = ThreadingHTTPServer(("127.0.0.1", PORT), Handler)
    if CERT:
        tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        tls.load_cert_chain(*CERT)
        server.socket = tls.wrap_socket(server.socket, server_side=True)
    print(f"IoT API stand-in listening on 127.0.0.1:{PORT}", flush=True)
    server.serve_forever()
