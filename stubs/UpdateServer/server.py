"""Stand-in for the update server (not the real one): HTTPS on 127.0.0.1:8443, started by start.sh.

GET /updateService?command=getMessagesAddressedTo&addressedTo=X answers <Messages> with one <Message>
element (MSGID, MSGTYP, MSGCTM, MSGRCP, MSGSND, MSGTXT, as the update service reads them) for each
file <datadir>/queue/X/*.xml, in name order; none at first. Other paths and commands answer 404.
A message is queued for X by writing it as <datadir>/queue/X/<MSGID>.xml.
POST /updateService/sendMessage queues the posted <Message> for its MSGRCP under a new MSGID, answers
<MSGID>, and appends it as a line to <datadir>/posted.log (kept, whatever is deleted later).
DELETE /updateService/deleteMessage?msgId=ID removes message ID from every queue.
GET /updateService?command=fileDownload&filename=F answers the bytes of <datadir>/files/F.
"""
import http.server
import pathlib
import ssl
import sys
import threading
import urllib.parse
import uuid
import xml.etree.ElementTree as ET

DATA = pathlib.Path(sys.argv[1])


def messages_addressed_to(query):
    folder = DATA / "queue" / pathlib.Path(query.get("addressedTo", [""])[0]).name
    files = sorted(folder.glob("*.xml")) if folder.is_dir() else []
    return "<Messages>" + "".join(f.read_text(encoding="utf-8").strip() for f in files) + "</Messages>"


# command name -> function(query) giving the XML answer to GET /updateService?command=...
COMMANDS = {"getMessagesAddressedTo": messages_addressed_to}


POSTED = threading.Lock()


def file_download(query):
    path = DATA / "files" / pathlib.Path(query.get("filename", [""])[0]).name
    return path.read_bytes() if path.is_file() else None


class Handler(http.server.BaseHTTPRequestHandler):
    def answer(self, status, body=b"", content_type="application/xml; charset=utf-8"):
        self.send_response(status)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_POST(self):
        if urllib.parse.urlsplit(self.path).path != "/updateService/sendMessage":
            self.send_error(404)
            return
        message = ET.fromstring(self.rfile.read(int(self.headers.get("Content-Length", 0))))
        msgid = uuid.uuid4().hex
        ET.SubElement(message, "MSGID").text = msgid
        text = ET.tostring(message, encoding="unicode")
        folder = DATA / "queue" / pathlib.Path(message.findtext("MSGRCP", "")).name
        with POSTED:
            folder.mkdir(parents=True, exist_ok=True)
            (folder / f"{msgid}.xml").write_text(text, encoding="utf-8")
            with open(DATA / "posted.log", "a", encoding="utf-8") as log:
                log.write(text.replace("\n", " ") + "\n")
        self.answer(200, f"<MSGID>{msgid}</MSGID>".encode("utf-8"))

    def do_DELETE(self):
        url = urllib.parse.urlsplit(self.path)
        msgid = pathlib.Path(urllib.parse.parse_qs(url.query).get("msgId", [""])[0]).name
        found = list((DATA / "queue").glob(f"*/{msgid}.xml")) if msgid and url.path == "/updateService/deleteMessage" else []
        for path in found:
            path.unlink(missing_ok=True)
        self.answer(200 if found else 404)

    def do_GET(self):
        url = urllib.parse.urlsplit(self.path)
        query = urllib.parse.parse_qs(url.query)
        if url.path == "/updateService" and query.get("command", [""])[0] == "fileDownload":
            body = file_download(query)
            if body is None:
                self.send_error(404)
            else:
                self.answer(200, body, "application/octet-stream")
            return
        command = COMMANDS.get(query.get("command", [""])[0]) if url.path == "/updateService" else None
        if command is None:
            self.send_error(404)
            return
        body = ('<?xml version="1.0" encoding="utf-8"?>' + command(query)).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "application/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


server = http.server.ThreadingHTTPServer(("127.0.0.1", 8443), Handler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(DATA / "server.crt", DATA / "server.key")
server.socket = context.wrap_socket(server.socket, server_side=True)
print("update-server stand-in on https://127.0.0.1:8443, data in", DATA, flush=True)
server.serve_forever()
