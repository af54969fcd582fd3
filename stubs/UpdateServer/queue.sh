#!/bin/sh
# Queues a message on the running update-server stand-in (server.py), as the server's owner would, and
# prints its id:  queue.sh RECIPIENT TYPE ['Key=Value##Key2=Value2']
# RECIPIENT is BelviZo (the service on every client) or one client's ClientID; the sender is GALAppPublisher.
exec python3 - "$@" <<'PY'
import ssl, sys, time, urllib.request
import xml.etree.ElementTree as ET
message = ET.Element("Message")
for tag, value in zip(("MSGTYP", "MSGSND", "MSGRCP", "MSGCTM", "MSGRID", "MSGTXT"),
                      (sys.argv[2], "GALAppPublisher", sys.argv[1], time.strftime("%Y-%m-%dT%H:%M:%S"), "", (sys.argv + [""])[3])):
    ET.SubElement(message, tag).text = value
request = urllib.request.Request("https://127.0.0.1:8443/updateService/sendMessage", ET.tostring(message), method="POST")
with urllib.request.urlopen(request, context=ssl._create_unverified_context()) as answer:
    print(ET.fromstring(answer.read()).text)
PY
