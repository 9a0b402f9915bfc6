#!/usr/bin/env python3
"""Stand-in for the vendor's update server (not the real one), to try the update check offline.

    python3 update_server.py <folder> [port]

Serves the files of <folder> (WebUpdates2022.ini, ...) for https://updates.tools-vendor.example/updates/
as a web proxy on 127.0.0.1:<port> (default 18443): Mono's web client reaches it through the
http_proxy setting, asks to CONNECT, and gets TLS with a certificate of a local test CA. The CA
is made in <folder>/certs and must be trusted by the run's HOME once:

    HOME=<run home> cert-sync --user <folder>/certs/ca.pem
"""
import os, socket, ssl, subprocess, sys, threading

folder = os.path.abspath(sys.argv[1])
port = int(sys.argv[2]) if len(sys.argv) > 2 else 18443
certs = os.path.join(folder, "certs")
host = "updates.tools-vendor.example"


def make_certificates():
    os.makedirs(certs, exist_ok=True)
    run = lambda *args: subprocess.run(["openssl", *args], cwd=certs, check=True, capture_output=True)
    run("req", "-x509", "-newkey", "rsa:2048", "-nodes", "-keyout", "ca.key", "-out", "ca.pem", "-days", "30",
        "-subj", "/CN=Update server stand-in CA", "-addext", "basicConstraints=critical,CA:TRUE", "-addext", "keyUsage=keyCertSign")
    run("req", "-newkey", "rsa:2048", "-nodes", "-keyout", "server.key", "-out", "server.csr", "-subj", "/CN=" + host)
    with open(os.path.join(certs, "ext"), "w") as ext:
        ext.write("subjectAltName=DNS:%s\nextendedKeyUsage=serverAuth\n" % host)
    run("x509", "-req", "-in", "server.csr", "-CA", "ca.pem", "-CAkey", "ca.key", "-CAcreateserial",
        "-out", "server.pem", "-days", "30", "-extfile", "ext")


def read_head(sock):
    data = b""
    while b"\r\n\r\n" not in data:
        chunk = sock.recv(4096)
        if not chunk:
            break
        data += chunk
    return data.split(b"\r\n")[0].decode()


def serve(client, context):
    try:
        request = read_head(client)
        if not request.startswith("CONNECT %s:443" % host):
            client.sendall(b"HTTP/1.1 403 Forbidden\r\nContent-Length: 0\r\n\r\n")
            return
        client.sendall(b"HTTP/1.1 200 Connection established\r\n\r\n")
        tls = context.wrap_socket(client, server_side=True)
        path = read_head(tls).split(" ")[1]
        name = os.path.join(folder, os.path.basename(path))
        if path.startswith("/updates/") and os.path.isfile(name):
            body = open(name, "rb").read()
            tls.sendall(b"HTTP/1.1 200 OK\r\nContent-Length: %d\r\nConnection: close\r\n\r\n" % len(body) + body)
            print("served", path, flush=True)
        else:
            tls.sendall(b"HTTP/1.1 404 Not Found\r\nContent-Length: 0\r\nConnection: close\r\n\r\n")
            print("not found", path, flush=True)
        tls.close()
    except (OSError, IndexError) as error:
        print("request failed:", error, flush=True)
    finally:
        client.close()


if not os.path.exists(os.path.join(certs, "server.pem")):
    make_certificates()
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(os.path.join(certs, "server.pem"), os.path.join(certs, "server.key"))
listener = socket.create_server(("127.0.0.1", port))
print("update server stand-in on 127.0.0.1:%d serving %s" % (port, folder), flush=True)
while True:
    connection, _ = listener.accept()
    threading.Thread(target=serve, args=(connection, context), daemon=True).start()
