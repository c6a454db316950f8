#!/usr/bin/env python3
# Stands in for the central reports server (an outside PHP site) that FrmTblFastReports (005 MelriRia) sends report
# templates to and takes them from: a small HTTP server on 127.0.0.1 that stores what is posted, lists it and serves it.
#   POST <base>/post.php       form key, action=post__WelmeviaUcSelectOtherReports_001, UniqName, RowName, Des, IsSys,
#                              SysID, CreatorName -> the new template's id, or -1 when the key (password) is wrong
#   POST <base>/upload_01.php  multipart file "<id>.frx" of a posted template -> Files/FastReport_OtherReports/<id>.frx
#   GET  <base>/index.php?key=..&action=json__WelmeviaUcSelectOtherReports_001_1399&UniqName=..
#                              -> JSON list of that UniqName's templates that have their file
#   GET  <base>/Files/FastReport_OtherReports/<id>.frx -> the file
# Usage: python3 reports_server.py [--port 8090] [--dir reports_data] [--base /ERP] [--password YOUR_PASSWORD]
#                                  [--api-key YOUR_API_KEY]
import argparse, json, os, re, threading
from email import policy
from email.parser import BytesParser
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

FILES = "Files/FastReport_OtherReports"
lock = threading.Lock()


def load_list():
    path = os.path.join(args.dir, "reports.json")
    if not os.path.exists(path):
        return []
    with open(path, encoding="utf-8") as f:
        return json.load(f)


def save_list(rows):
    with open(os.path.join(args.dir, "reports.json"), "w", encoding="utf-8") as f:
        json.dump(rows, f, ensure_ascii=False, indent=1)


def file_path(row_id):
    return os.path.join(args.dir, FILES, "%d.frx" % row_id)


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, body, ctype="text/plain; charset=utf-8"):
        data = body if isinstance(body, bytes) else body.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def route(self):
        path = urlsplit(self.path).path
        if not path.startswith(args.base + "/"):
            return None
        return path[len(args.base) + 1:]

    def do_GET(self):
        route = self.route()
        query = {k: v[0] for k, v in parse_qs(urlsplit(self.path).query).items()}
        if route == "index.php":
            if query.get("key") != args.api_key:
                return self.reply(403, "invalid key")
            if query.get("action") != "json__WelmeviaUcSelectOtherReports_001_1399":
                return self.reply(400, "unknown action")
            with lock:
                rows = [r for r in load_list() if r["UniqName"] == query.get("UniqName", "")
                        and os.path.exists(file_path(int(r["RowID"])))]
            return self.reply(200, json.dumps(rows, ensure_ascii=False), "application/json; charset=utf-8")
        m = re.fullmatch(FILES + r"/(\d+)\.frx", route or "")
        if m and os.path.exists(file_path(int(m.group(1)))):
            with open(file_path(int(m.group(1))), "rb") as f:
                return self.reply(200, f.read(), "application/octet-stream")
        self.reply(404, "not found")

    def do_POST(self):
        route = self.route()
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if route == "post.php":
            form = {k: v[0] for k, v in parse_qs(body.decode("ascii", "replace"), keep_blank_values=True).items()}
            if form.get("key") != args.password or form.get("action") != "post__WelmeviaUcSelectOtherReports_001":
                return self.reply(200, "-1")
            with lock:
                rows = load_list()
                row_id = max([int(r["RowID"]) for r in rows], default=0) + 1
                rows.append({"RowID": str(row_id), "UniqName": form.get("UniqName", ""), "RowName": form.get("RowName", ""),
                             "Des": form.get("Des", ""), "IsSys": form.get("IsSys", "0"), "SysID": form.get("SysID", ""),
                             "CreatorName": form.get("CreatorName", "")})
                save_list(rows)
            return self.reply(200, str(row_id))
        if route == "upload_01.php":
            message = BytesParser(policy=policy.default).parsebytes(
                b"Content-Type: " + self.headers.get("Content-Type", "").encode("latin-1") + b"\r\n\r\n" + body)
            for part in message.iter_parts():
                m = re.fullmatch(r"(\d+)\.frx", os.path.basename(part.get_filename() or ""))
                with lock:
                    known = m and any(int(r["RowID"]) == int(m.group(1)) for r in load_list())
                    if known:
                        with open(file_path(int(m.group(1))), "wb") as f:
                            f.write(part.get_payload(decode=True))
                        return self.reply(200, "OK")
            return self.reply(400, "no file of a posted template")
        self.reply(404, "not found")


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description="Reports server stand-in")
    parser.add_argument("--port", type=int, default=8090)
    parser.add_argument("--dir", default="reports_data")
    parser.add_argument("--base", default="/ERP")
    parser.add_argument("--password", default="YOUR_PASSWORD")
    parser.add_argument("--api-key", default="YOUR_API_KEY")
    args = parser.parse_args()
    os.makedirs(os.path.join(args.dir, FILES), exist_ok=True)
    print("Reports server stand-in on http://127.0.0.1:%d%s" % (args.port, args.base), flush=True)
    ThreadingHTTPServer(("127.0.0.1", args.port), Handler).serve_forever()
