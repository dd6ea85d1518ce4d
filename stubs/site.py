# Stand-in for the mod's download site (www.modhost.example). The installer reaches it through
# http_proxy, so each request names the whole URL ("GET http://www.modhost.example/path").
# An https request comes as "CONNECT host:443"; the site then speaks TLS with the certificate it is
# given and takes the request inside. It serves the files under the folder it is given, whatever the
# host; a request for X.zip where folder X exists gets that folder zipped. Anything else is a 404.
# usage: python3 site.py FOLDER PORT CERTIFICATE KEY
import io, os, ssl, sys, zipfile
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import unquote, urlsplit

root = os.path.abspath(sys.argv[1])
tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
tls.load_cert_chain(sys.argv[3], sys.argv[4])


class Site(BaseHTTPRequestHandler):
    def do_CONNECT(self):
        self.send_response(200)
        self.end_headers()
        self.connection = tls.wrap_socket(self.connection, server_side=True)
        self.rfile, self.wfile = self.connection.makefile('rb'), self.connection.makefile('wb', 0)
        self.close_connection = False

    def do_GET(self):
        path = os.path.normpath(os.path.join(root, unquote(urlsplit(self.path).path).lstrip('/')))
        if not path.startswith(root + os.sep):
            body = None
        elif os.path.isfile(path):
            with open(path, 'rb') as f:
                body = f.read()
        elif path.endswith('.zip') and os.path.isdir(path[:-4]):
            data = io.BytesIO()
            with zipfile.ZipFile(data, 'w', zipfile.ZIP_DEFLATED) as z:
                for folder, _, files in os.walk(path[:-4]):
                    for name in sorted(files):
                        z.write(os.path.join(folder, name), os.path.relpath(os.path.join(folder, name), path[:-4]))
            body = data.getvalue()
        else:
            body = None
        if body is None:
            self.send_error(404)
            return
        self.send_response(200)
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)


ThreadingHTTPServer(('127.0.0.1', int(sys.argv[2])), Site).serve_forever()
