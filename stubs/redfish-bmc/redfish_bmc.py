# Stand-in for a server's Redfish BMC (no hardware): serves the DMTF Redfish REST tree from a small in-memory model over HTTP.
"""Usage: python3 redfish_bmc.py PORT [--user USER] [--password PASSWORD]

Serves http://127.0.0.1:PORT/redfish/v1/. The service root is open, as Redfish allows; every other
resource needs basic auth. Collections list the model's resources that stand below them.
"""
import argparse
import base64
import http.server
import json

ROOT = "/redfish/v1"
COLLECTIONS = {
    ROOT + "/Chassis": ("#ChassisCollection.ChassisCollection", "Chassis Collection"),
    ROOT + "/Systems": ("#ComputerSystemCollection.ComputerSystemCollection", "Computer System Collection"),
}
OK = {"State": "Enabled", "Health": "OK", "HealthRollup": "OK"}
MODEL = {
    ROOT + "/Chassis/1": {
        "@odata.type": "#Chassis.v1_14_0.Chassis", "Id": "1", "Name": "Computer System Chassis",
        "ChassisType": "RackMount", "Manufacturer": "Stand-in", "Model": "BMC-1U", "SerialNumber": "SN0001",
        "PartNumber": "PN-1U", "AssetTag": "rack-a", "PowerState": "On", "IndicatorLED": "Off",
        "HeightMm": 44.45, "WidthMm": 482.6, "DepthMm": 700, "WeightKg": 15.5, "Status": OK,
        "Thermal": {"@odata.id": ROOT + "/Chassis/1/Thermal"},
        "Location": {"PostalAddress": {"Country": "GB", "City": "London", "PostalCode": "EC1A 1BB"}},
        "Links": {"ComputerSystems": [{"@odata.id": ROOT + "/Systems/1"}]},
    },
    ROOT + "/Chassis/1/Thermal": {
        "@odata.type": "#Thermal.v1_7_0.Thermal", "Id": "Thermal", "Name": "Thermal",
        "Temperatures": [
            {"MemberId": "0", "Name": "CPU1 Temp", "ReadingCelsius": 41, "UpperThresholdCritical": 90,
             "PhysicalContext": "CPU", "Status": OK},
            {"MemberId": "1", "Name": "Inlet Temp", "ReadingCelsius": 22, "UpperThresholdCritical": 45,
             "PhysicalContext": "Intake", "Status": OK},
        ],
        "Fans": [{"MemberId": "0", "Name": "Fan1", "Reading": 4800, "ReadingUnits": "RPM",
                  "LowerThresholdFatal": 500, "MinReadingRange": 0, "MaxReadingRange": 12000,
                  "PhysicalContext": "SystemBoard", "Status": OK}],
    },
    ROOT + "/Systems/1": {
        "@odata.type": "#ComputerSystem.v1_13_0.ComputerSystem", "Id": "1", "Name": "System",
        "SystemType": "Physical", "Manufacturer": "Stand-in", "Model": "BMC-1U", "SerialNumber": "SN0001",
        "HostName": "host1", "PowerState": "On", "BiosVersion": "1.0.0", "Status": OK,
    },
}


def document(path):
    if path == ROOT:
        return {"@odata.type": "#ServiceRoot.v1_11_0.ServiceRoot", "Id": "RootService", "Name": "Root Service",
                "RedfishVersion": "1.11.0", "UUID": "00000000-0000-0000-0000-000000000001",
                "Vendor": "Stand-in", "Product": "Redfish BMC stand-in",
                "Chassis": {"@odata.id": ROOT + "/Chassis"}, "Systems": {"@odata.id": ROOT + "/Systems"}}
    if path in COLLECTIONS:
        members = sorted(p for p in MODEL if p.rsplit("/", 1)[0] == path)
        return {"@odata.type": COLLECTIONS[path][0], "Name": COLLECTIONS[path][1],
                "Members@odata.count": len(members), "Members": [{"@odata.id": p} for p in members]}
    return MODEL.get(path)


class Handler(http.server.BaseHTTPRequestHandler):
    def answer(self, code, doc, headers=()):
        body = json.dumps(doc).encode()
        self.send_response(code)
        for k, v in headers:
            self.send_header(k, v)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("OData-Version", "4.0")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        path = self.path.split("?")[0].rstrip("/")
        want = "Basic " + base64.b64encode(("%s:%s" % (args.user, args.password)).encode()).decode()
        if path != ROOT and self.headers.get("Authorization") != want:
            return self.answer(401, {"error": {"code": "Base.1.8.AccessDenied", "message": "Unauthorized"}},
                               [("WWW-Authenticate", 'Basic realm="Redfish"')])
        doc = document(path)
        if doc is None:
            return self.answer(404, {"error": {"code": "Base.1.8.ResourceMissingAtURI", "message": path}})
        self.answer(200, dict(doc, **{"@odata.id": path if path != ROOT else ROOT + "/"}))

    def log_message(self, *a):
        pass


if __name__ == "__main__":
    p = argparse.ArgumentParser()
    p.add_argument("port", type=int)
    p.add_argument("--user", default="admin")
    p.add_argument("--password", default="password")
    args = p.parse_args()
    server = http.server.ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("redfish-bmc stand-in on http://127.0.0.1:%d%s/" % (args.port, ROOT), flush=True)
    server.serve_forever()
