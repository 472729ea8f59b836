#!/usr/bin/env python3
"""Stand-in for the head office's SOAP web service, which can't be had here: an HTTP server on
localhost that answers PosSync's SOAP 1.1 calls from its own SQLite store (seeded from seed.sql).

DownLoadData: inJsonParam {"tableName": T, "syncTime": "yyyy-MM-dd HH:mm:ss"} answers
  {"data": {T: [rows stored or changed after syncTime]}, "syncTime": "<its clock>"}.
UpLoadData: inJsonParam {"data": {T: [rows], ...}} stores the rows of tables it keeps and answers
  {"result": "success", ...}; for a table or column it doesn't keep it stores nothing and answers
  "fail" with the reason in errMsg. A request it can't read answers a SOAP fault (HTTP 500).

Usage: headoffice.py STORE_FILE   port: $HEADOFFICE_STUB_PORT, default 8765.
"""
import datetime
import json
import os
import sqlite3
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
TEMPURI = 'http://tempuri.org/'
STAMP = "strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime')"
STORE = sys.argv[1] if len(sys.argv) > 1 else 'headoffice.db'


def open_store():
    new = not os.path.exists(STORE)
    db = sqlite3.connect(STORE, timeout=30)
    if new:
        with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'seed.sql'), encoding='utf-8') as f:
            db.executescript(f.read())
        for (table,) in db.execute("SELECT name FROM sqlite_master WHERE type = 'table'").fetchall():
            db.execute('UPDATE "%s" SET lastUpdatedStamp = %s' % (table, STAMP))
            # Every insert and change is stamped, so a download finds it by lastUpdatedStamp.
            for event in ('INSERT', 'UPDATE'):
                db.execute('CREATE TRIGGER "%s_%s" AFTER %s ON "%s" BEGIN UPDATE "%s" SET lastUpdatedStamp = %s '
                           'WHERE rowid = NEW.rowid; END' % (table, event, event, table, table, STAMP))
        db.commit()
    return db


def kept(db, table):
    return db.execute("SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = ?", (table,)).fetchone()


def download(db, param):
    table = param['tableName']
    if not kept(db, table):
        raise ValueError('no such table: %s' % table)
    cursor = db.execute('SELECT * FROM "%s" WHERE lastUpdatedStamp > ?' % table, (param['syncTime'],))
    names = [d[0] for d in cursor.description]
    rows = [{n: (None if v is None else str(v)) for n, v in zip(names, row) if n != 'lastUpdatedStamp'}
            for row in cursor.fetchall()]
    now = datetime.datetime.now().strftime('%Y-%m-%d %H:%M:%S')
    return {'data': {table: rows}, 'syncTime': now}


def upload(db, param):
    data = param.get('data') or {}
    names = ','.join(data)
    try:
        if not data:
            raise sqlite3.Error('no data')
        for table, rows in data.items():
            if not kept(db, table):
                raise sqlite3.Error('no such table: %s' % table)
            for row in rows:
                columns = ','.join('"%s"' % c for c in row)
                marks = ','.join('?' * len(row))
                db.execute('INSERT OR REPLACE INTO "%s" (%s) VALUES (%s)' % (table, columns, marks),
                           list(row.values()))
        db.commit()
        return {'result': 'success', 'tableName': names, 'errMsg': ''}
    except sqlite3.Error as e:
        db.rollback()
        return {'result': 'fail', 'tableName': names, 'errMsg': str(e)}


METHODS = {'DownLoadData': download, 'UpLoadData': upload}


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        try:
            call = ET.fromstring(body).find('{%s}Body' % SOAP)[0]
            method = call.tag.split('}')[-1]
            param = json.loads(call.find('{%s}inJsonParam' % TEMPURI).text)
            db = open_store()
            try:
                answer = json.dumps(METHODS[method](db, param), ensure_ascii=False)
            finally:
                db.close()
            status, content = 200, ('<%sResponse xmlns="%s"><%sResult>%s</%sResult></%sResponse>'
                                    % (method, TEMPURI, method, escape(answer), method, method))
        except Exception as e:
            status, content = 500, ('<soap:Fault><faultcode>soap:Client</faultcode><faultstring>%s'
                                    '</faultstring></soap:Fault>' % escape('%s: %s' % (type(e).__name__, e)))
        reply = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="%s"><soap:Body>%s'
                 '</soap:Body></soap:Envelope>' % (SOAP, content)).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(reply)))
        self.end_headers()
        self.wfile.write(reply)

    def log_message(self, fmt, *args):
        sys.stderr.write('headoffice: %s\n' % (fmt % args))


if __name__ == '__main__':
    open_store().close()
    server = ThreadingHTTPServer(('127.0.0.1', int(os.environ.get('HEADOFFICE_STUB_PORT', '8765'))), Handler)
    print('headoffice stub listening on', server.server_address, flush=True)
    server.serve_forever()
