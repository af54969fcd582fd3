"""Stand-in for the update server (not the real one): HTTPS on 127.0.0.1:8443, started by start.sh.

GET /updateService?command=getMessagesAddressedTo&addressedTo=X answers <Messages> with one <Message>
element (MSGID, MSGTYP, MSGCTM, MSGRCP, MSGSND, MSGTXT, as the update service reads them) for each
file <datadir>/queue/X/*.xml, in name order; none at first. Other paths and commands answer 404.
"""
import http.server
import pathlib
import ssl
import sys
import urllib.parse

DATA = pathlib.Path(sys.argv[1])


def messages_addressed_to(query):
    folder = DATA / "queue" / pathlib.Path(query.get("addressedTo", [""])[0]).name
    files = sorted(folder.glob("*.xml")) if folder.is_dir() else []
    return "<Messages>" + "".join(f.read_text(encoding="utf-8").strip() for f in files) + "</Messages>"


# command name -> function(query) giving the XML answer to GET /updateService?command=...
COMMANDS = {"getMessagesAddressedTo": messages_addressed_to}


class Handler(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        url = urllib.parse.urlsplit(self.path)
        query = urllib.parse.parse_qs(url.query)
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
# The handshake runs in each request's thread, so a client that stalls holds up no other.
server.socket = context.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
print("update-server stand-in on https://127.0.0.1:8443, data in", DATA, flush=True)
server.serve_forever()
