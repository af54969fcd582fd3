"""Stand-in for the update server (not the real one): HTTPS on 127.0.0.1:8443, started by start.sh.
A message queue kept in files under its data dir <datadir>:

GET /updateService?command=getMessagesAddressedTo&addressedTo=X answers <Messages> with one <Message>
element (MSGID, MSGTYP, MSGCTM, MSGRCP, MSGSND, MSGTXT, as the update service reads them) for each
file <datadir>/queue/X/*.xml, in name order; none at first.
POST /updateService/sendMessage with a <Message> (MSGTYP, MSGSND, MSGRCP, MSGCTM, MSGRID, MSGTXT) queues it
for its MSGRCP as <datadir>/queue/MSGRCP/ID.xml under a new ID (rising) and answers <MSGID>ID</MSGID>; a
copy stays in <datadir>/posted/ID.xml, the record of all that was posted (a delete leaves it).
queue.sh queues a message this way, as the server's owner does.
DELETE /updateService/deleteMessage?msgId=ID takes message ID off the queue and adds a line ID to
<datadir>/deleted.txt; 404 when it is not queued.
GET /updateService?command=fileDownload&filename=F answers the bytes of <datadir>/files/F.
Other paths and commands answer 404.
"""
import http.server
import pathlib
import ssl
import sys
import threading
import time
import urllib.parse
import xml.etree.ElementTree as ET

DATA = pathlib.Path(sys.argv[1])
LOCK = threading.Lock()
LAST_ID = [0]


def messages_addressed_to(query):
    folder = DATA / "queue" / pathlib.Path(query.get("addressedTo", [""])[0]).name
    files = sorted(folder.glob("*.xml")) if folder.is_dir() else []
    return "<Messages>" + "".join(f.read_text(encoding="utf-8").strip() for f in files) + "</Messages>"


def file_download(query):
    file = DATA / "files" / pathlib.Path(query.get("filename", [""])[0]).name
    return file.read_bytes() if file.is_file() else None


def send_message(body):
    message = ET.fromstring(body)
    with LOCK:
        # The time in ns: ids stay unique across restarts and sort by age.
        LAST_ID[0] = max(LAST_ID[0] + 1, time.time_ns())
        msgid = str(LAST_ID[0])
    ET.SubElement(message, "MSGID").text = msgid
    text = ET.tostring(message, encoding="unicode")
    for folder in (DATA / "queue" / pathlib.Path(message.findtext("MSGRCP", "")).name, DATA / "posted"):
        folder.mkdir(parents=True, exist_ok=True)
        # Written whole, then named .xml, so readers of the folder never see half a message.
        (folder / f"{msgid}.tmp").write_text(text, encoding="utf-8")
        (folder / f"{msgid}.tmp").replace(folder / f"{msgid}.xml")
    return f"<MSGID>{msgid}</MSGID>"


def delete_message(query):
    msgid = pathlib.Path(query.get("msgId", [""])[0]).name
    queued = list((DATA / "queue").glob(f"*/{msgid}.xml")) if msgid else []
    if not queued:
        return None
    for file in queued:
        file.unlink()
    with LOCK, open(DATA / "deleted.txt", "a", encoding="utf-8") as deleted:
        deleted.write(msgid + "\n")
    return ""


# command name -> function(query) giving the XML answer to GET /updateService?command=...
COMMANDS = {"getMessagesAddressedTo": messages_addressed_to}


class Handler(http.server.BaseHTTPRequestHandler):
    def answer(self, body, content_type="application/xml; charset=utf-8"):
        if body is None:
            self.send_error(404)
            return
        self.send_response(200)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        url = urllib.parse.urlsplit(self.path)
        query = urllib.parse.parse_qs(url.query)
        name = query.get("command", [""])[0] if url.path == "/updateService" else None
        if name == "fileDownload":
            self.answer(file_download(query), "application/octet-stream")
        else:
            command = COMMANDS.get(name)
            self.answer(('<?xml version="1.0" encoding="utf-8"?>' + command(query)).encode("utf-8") if command else None)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        self.answer(send_message(body).encode("utf-8") if self.path == "/updateService/sendMessage" else None)

    def do_DELETE(self):
        url = urllib.parse.urlsplit(self.path)
        found = delete_message(urllib.parse.parse_qs(url.query)) if url.path == "/updateService/deleteMessage" else None
        self.answer(None if found is None else b"")


server = http.server.ThreadingHTTPServer(("127.0.0.1", 8443), Handler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(DATA / "server.crt", DATA / "server.key")
# The handshake runs in each request's thread, so a client that stalls holds up no other.
server.socket = context.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
print("update-server stand-in on https://127.0.0.1:8443, data in", DATA, flush=True)
server.serve_forever()
