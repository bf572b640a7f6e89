# The S3 stand-in's server: moto's S3 server (python3 -m moto.server), started by s3-standin.sh,
# with two mends for how it is reached here.
# - It closes every connection after its response. Since it is reached as a proxy, it says so with
#   Proxy-Connection too, the header a proxy's client (Mono's HttpWebRequest) reads.
# - It picks the service from a Signature Version 4 credential scope. An S3 signature version 2
#   ("AWS id:signature") whose Base64 holds four '/' looked like one; such requests go to S3, as
#   moto does for every other version 2 signature.
import moto.server
import werkzeug.serving
from moto.moto_server.werkzeug_app import DomainDispatcherApplication

send_header = werkzeug.serving.WSGIRequestHandler.send_header


def send_header_as_proxy(self, keyword, value):
    send_header(self, keyword, value)
    if keyword == "Connection":
        send_header(self, "Proxy-Connection", value)


infer_service_region_host = DomainDispatcherApplication.infer_service_region_host


def infer_signature_version_2_as_s3(self, environ, path):
    if environ.get("HTTP_AUTHORIZATION", "").startswith("AWS "):
        return None
    return infer_service_region_host(self, environ, path)


werkzeug.serving.WSGIRequestHandler.send_header = send_header_as_proxy
DomainDispatcherApplication.infer_service_region_host = infer_signature_version_2_as_s3
moto.server.main()
