#!/usr/bin/env python3
"""Stand-in for the SMS gateway's SOAP web service: no SMS gateway can be had here.
Serves POST /sendsms.asmx on 127.0.0.1:<port>, reads the SOAP 1.1 SendSms call (namespace as in
001_Mail2SMS/src/WS_SendSms/Reference.vb), appends each SMS as one JSON line to <outbox> and answers an empty
SendSmsResponse. Usage: sms_gateway.py <port> <outbox>"""
import json
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, HTTPServer

NS = '{http://FreebieSMS.co.uk}'
FIELDS = ('FromName', 'FromNumber', 'ToNumber', 'Message', 'locale')
RESPONSE = (b'<?xml version="1.0" encoding="utf-8"?>'
            b'<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>'
            b'<SendSmsResponse xmlns="http://FreebieSMS.co.uk" /></soap:Body></soap:Envelope>')


class SendSms(BaseHTTPRequestHandler):
    def do_POST(self):
        if self.path.lower() != '/sendsms.asmx':
            return self.send_error(404)
        call = ET.fromstring(self.rfile.read(int(self.headers['Content-Length']))).find('.//' + NS + 'SendSms')
        if call is None:
            return self.send_error(400, 'no SendSms call')
        with open(sys.argv[2], 'a', encoding='utf-8') as outbox:
            outbox.write(json.dumps({f: call.findtext(NS + f) for f in FIELDS}) + '\n')
        self.send_response(200)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(RESPONSE)))
        self.end_headers()
        self.wfile.write(RESPONSE)


HTTPServer(('127.0.0.1', int(sys.argv[1])), SendSms).serve_forever()
