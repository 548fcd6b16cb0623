#!/usr/bin/env python3
"""Stand-in for the M-Pesa payment gateway (https://pos-payment-qa.example), reached through the
http_proxy setting so that the library's URLs stay as they are: the library's CONNECT through it
ends here, and the gateway answers inside that tunnel over TLS, with a certificate for its host
name that it makes once (openssl) in the temporary folder and puts in this user's store of
certificates that Mono trusts. Plain http to the gateway is refused. It knows one
merchant, given at its start, registers the merchant's tills, takes payment requests and cancels
pending ones, with its callback for each (MPQ_STATUS CANCELLED). It also stands in for the
customer's phone: POST http://127.0.0.1:PORT/phone/approve?msisdn=NUMBER approves that number's
pending request and delivers the gateway's callback (after &delay=SECONDS, 0 by default) into
MPESA_PROCESS_QUEUE of the POS database (the SQL Server stand-in's SQLite file). Its tokens and
requests live as long as it runs.
Usage: gateway.py PORT POS_DATABASE_FILE MERCHANT_ID SP_ID SP_PASSWORD"""
import base64
import hashlib
import json
import os
import random
import re
import shutil
import sqlite3
import ssl
import string
import subprocess
import sys
import tempfile
import threading
import uuid
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

PORT, DATABASE, MERCHANT_ID, SP_ID, SP_PASSWORD = sys.argv[1:6]
tokens = {}        # auth token -> customer_id
transactions = {}  # id -> request, with its status: pending, approved, cancelled
lock = threading.Lock()
HOST = 'pos-payment-qa.example'
CERT, KEY = (os.path.join(tempfile.gettempdir(), 'mpesa-gateway-standin.' + end) for end in ('crt', 'key'))


def tls():
    if not (os.path.exists(CERT) and os.path.exists(KEY)):
        subprocess.run(['openssl', 'req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-days', '3650', '-keyout', KEY,
                        '-out', CERT, '-subj', '/CN=' + HOST, '-addext', 'subjectAltName=DNS:' + HOST,
                        '-addext', 'basicConstraints=critical,CA:FALSE'], check=True, capture_output=True)
    # Mono's TLS trusts the certificates of this user's store that stand under their subject hash.
    name = subprocess.run(['openssl', 'x509', '-hash', '-noout', '-in', CERT], check=True, capture_output=True,
                          text=True).stdout.strip()
    store = os.path.join(os.path.expanduser('~'), '.config', '.mono', 'new-certs', 'Trust')
    os.makedirs(store, exist_ok=True)
    shutil.copyfile(CERT, os.path.join(store, name + '.0'))
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(CERT, KEY)
    return context


def register(body):
    stamp = body.get('req_time_stamp') or ''
    expected = base64.b64encode(hashlib.sha256((SP_ID + SP_PASSWORD + stamp).encode()).digest()).decode()
    if body.get('organization_short_code') != MERCHANT_ID or body.get('sp_id') != SP_ID \
            or body.get('sp_password') != expected:
        return {'code': '1', 'message': 'Invalid merchant credentials'}
    tills = []
    for till in body.get('till_name') or []:
        issued = uuid.uuid4().hex
        tokens[issued] = body.get('customer_id')
        tills.append({'till_name': till, 'auth_token': issued})
    return {'code': '0', 'message': 'Merchant registered', 'till_names': tills}


def request_transaction(body, token):
    msisdn, amount = str(body.get('msisdn') or ''), str(body.get('trans_amount') or '')
    if token not in tokens or tokens[token] != body.get('customer_id'):
        reason = 'Invalid auth token for this merchant'
    elif not re.fullmatch(r'\d{9,15}', msisdn):
        reason = 'Invalid phone number'
    elif not re.fullmatch(r'\d+(\.\d+)?', amount) or float(amount) <= 0:
        reason = 'Invalid transaction amount'
    else:
        request = {'id': 'ws_CO_' + uuid.uuid4().hex[:16], 'msisdn': msisdn, 'trans_amount': amount,
                   'transaction_status': 'pending'}
        transactions[request['id']] = dict(request, token=token)
        return {'code': '0', 'transaction_dtl': request}
    return {'code': '1', 'transaction_dtl': {'message': reason}}


def cancel_transaction(request_id, token):
    request = transactions.get(request_id)
    if request is None or request['token'] != token:
        return {'msg': 'Transaction request %s not found' % request_id}
    if request['transaction_status'] == 'approved':
        return {'msg': 'Transaction request validation approved: not allowed to cancel the transaction request'}
    if request['transaction_status'] == 'cancelled':
        return {'msg': 'Transaction request %s was already cancelled' % request_id}
    request['transaction_status'] = 'cancelled'
    deliver_callback(request, 'CANCELLED')
    return {'msg': 'Transaction request %s was pending and is cancelled' % request_id}


def deliver_callback(request, status):
    callback = {'id': request['id'], 'msisdn': request['msisdn'], 'trans_amount': request['trans_amount'],
                'mpesa_trans_id': request.get('mpesa_trans_id', ''), 'transaction_status': request['transaction_status']}
    with sqlite3.connect(DATABASE, timeout=30) as db:
        db.execute("update MPESA_PROCESS_QUEUE set MPQ_STATUS = ?, MPQ_JSON_MSG = ? where MPQ_NS_ID = ?",
                   (status, json.dumps(callback), request['id']))


def approve(query):
    pending = [r for r in transactions.values()
               if r['msisdn'] == query.get('msisdn', [''])[0] and r['transaction_status'] == 'pending']
    if not pending:
        return None
    request = pending[-1]
    request['transaction_status'] = 'approved'
    request['mpesa_trans_id'] = ''.join(random.choice(string.ascii_uppercase + string.digits) for _ in range(10))
    threading.Timer(float(query.get('delay', ['0'])[0]), deliver_callback, [request, 'COMPLETED']).start()
    return {'id': request['id'], 'mpesa_trans_id': request['mpesa_trans_id']}


class Gateway(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def answer(self, status, result):
        data = json.dumps(result).encode()
        self.send_response(status)
        self.send_header('Content-Type', 'application/json')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_CONNECT(self):
        self.send_response(200)
        self.end_headers()
        self.connection = self.server.tls.wrap_socket(self.connection, server_side=True)
        self.rfile, self.wfile = self.connection.makefile('rb'), self.connection.makefile('wb')
        self.close_connection = False

    def route(self):
        url = urlsplit(self.path)
        length = int(self.headers.get('Content-Length') or 0)
        text = self.rfile.read(length).decode() if length else ''
        token = self.headers.get('X-Mpesa-AuthToken') or ''
        if url.path.startswith('/payments/') and not isinstance(self.connection, ssl.SSLSocket):
            return self.answer(403, {'msg': 'The gateway answers over https only'})
        with lock:
            if self.command == 'POST' and url.path == '/payments/mpesa/register':
                return self.answer(200, register(json.loads(text)))
            if self.command == 'POST' and url.path == '/payments/mpesa/requestTransaction':
                return self.answer(200, request_transaction(json.loads(text), token))
            if self.command == 'DELETE' and url.path.startswith('/payments/mpesa/cancelTransaction/'):
                return self.answer(200, cancel_transaction(url.path.rsplit('/', 1)[1], token))
            if self.command == 'POST' and url.path == '/phone/approve':
                approved = approve(parse_qs(url.query))
                return self.answer(200 if approved else 404, approved or {'msg': 'No pending request for this number'})
        self.answer(404, {'msg': 'Not found'})

    do_POST = do_DELETE = route


if __name__ == '__main__':
    server = ThreadingHTTPServer(('127.0.0.1', int(PORT)), Gateway)
    server.tls = tls()
    server.serve_forever()
