#!/usr/bin/env python3
# Stand-in for the maker's licence server, which cannot be had here. It serves HTTPS on localhost
# at the address App.config's ServerApiBaseUrl names and refuses every request (Login, Session,
# Feedback) in the client's format, "false｜msg(reason)". It never signs anyone in.
import http.server
import ssl
import sys

REFUSAL = "false｜msg(이 라이선스 서버는 대체 서버입니다. 로그인을 허용하지 않습니다.)".encode("utf-8")


class Refuse(http.server.BaseHTTPRequestHandler):
    def do_POST(self):
        self.rfile.read(int(self.headers.get("Content-Length") or 0))
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(REFUSAL)))
        self.end_headers()
        self.wfile.write(REFUSAL)

    do_GET = do_POST


if __name__ == "__main__":
    folder, port = sys.argv[1], int(sys.argv[2])
    server = http.server.ThreadingHTTPServer(("127.0.0.1", port), Refuse)
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(folder + "/cert.pem", folder + "/key.pem")
    server.socket = context.wrap_socket(server.socket, server_side=True)
    server.serve_forever()
