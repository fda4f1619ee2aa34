#!/usr/bin/env python3
"""Stand-in for the ObviZa shop's SOAP API (http://schemas.obviza.com/api/soap/v1/), which can't be had here.

It answers, in SOAP 1.1 as the WCF client of 030 (ObviZaSynchronization.exe) speaks it, the calls of one sync run:
  startSyncTransaction       a new transaction id;
  addSyncInfo                keeps the {kind: {sync id: hash}} it is sent for the transaction;
  performSyncTransaction     compares them with what it holds: INSERT for an unknown sync id, UPDATE (with the shop
                             id) for a changed hash, and with ReturnNonSynced DELETE for what it holds of a kind sent
                             but was not sent; answers the count;
  getSyncTransactionResults  those results, OperationsPerPage at a time, page numbers from 1;
  modify                     applies the operations: keeps each entity's XML under its sync id with a shop id and
                             the hash, removes deleted ones, answers SUCCESS per operation;
  getOperationsLog           an INSERT entry for each order it holds that is not marked synced;
  get                        orders by id, customers by e-mail or id, customer addresses by id (with their shop ids);
  markOperationsLogSynced    marks the orders' log entries synced.
Orders come from <folder>/orders.xml (root <Orders>, one scSoapApiOrder element <Order> each, with <OrderId>).
What it holds is written to <folder>/state.json after each call, every call to <folder>/calls.log.
A wrong username/password in the request header is answered with a SOAP fault.

  python3 obviza_soap.py --port 8092 --folder /tmp/obviza-soap --username shop --password s3cret
"""
import argparse
import json
import os
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

NS = 'http://schemas.obviza.com/api/soap/v1/'
SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
# The kinds in the order scSoapApiGetSyncTransactionResultsResponse / scSoapApiModifyResponse hold them.
KINDS = ['Customer', 'CustomerAddress', 'CustomerGroup', 'Category', 'Manufacturer', 'ProductClass',
         'ProductClassXAttribute', 'Attribute', 'AttributeOption', 'AttributeInterval', 'ProductAttributeValue',
         'Product', 'ProductImage', 'ProductFile', 'BundleProduct', 'LocalOptionGroup', 'LocalOption', 'OptionGroup',
         'Option', 'ProductVariant', 'RelatedProduct']
SYNC_ORDER = ['Customer', 'CustomerAddress', 'CustomerGroup', 'Category', 'Manufacturer', 'ProductClass',
              'ProductClassXAttribute', 'Attribute', 'AttributeOption', 'AttributeInterval', 'ProductAttributeValue',
              'ProductImage', 'ProductFile', 'Product', 'BundleProduct', 'LocalOption', 'LocalOptionGroup',
              'OptionGroup', 'Option', 'ProductVariant', 'RelatedProduct']

args = None
lock = threading.Lock()
# catalog[kind][sync id] = {"id": shop id, "hash": hash, "xml": entity xml}
state = {'catalog': {k: {} for k in KINDS}, 'next_id': 1, 'synced_orders': [], 'transactions': {}}


def q(tag):
    # Incoming tags are kept without their namespace (see Handler).
    return tag


def idname(kind):
    return 'RelatedProductRecordId' if kind == 'RelatedProduct' else kind + 'Id'


def text(elem, tag, default=None):
    child = elem.find(q(tag))
    return child.text if child is not None and child.text is not None else default


def esc(value):
    return str(value).replace('&', '&amp;').replace('<', '&lt;').replace('>', '&gt;')


def envelope(body, array=False):
    # Mono's WCF (XmlSerializerFormat, bare) writes and reads the body element without namespace, its
    # children in the API's namespace (an array body's items too are without namespace, their children in it).
    head, rest = body.split('>', 1)
    body = head.replace(' xmlns="%s"' % NS, '') + '>' + rest
    if not head.endswith('/'):
        body = ET.tostring(_renamespace(ET.fromstring(body), 2 if array else 1), encoding='unicode')
    return ('<?xml version="1.0" encoding="utf-8"?><s:Envelope xmlns:s="%s"><s:Header>'
            '<scSoapApiResponseHeader xmlns="%s" /></s:Header><s:Body>%s</s:Body></s:Envelope>' % (SOAP, NS, body))


def _renamespace(root, depth):
    def walk(e, level):
        if level >= depth:
            e.tag = '{%s}%s' % (NS, e.tag.split('}')[-1])
        for child in e:
            walk(child, level + 1)
    walk(root, 0)
    return root


def fault(message):
    return ('<?xml version="1.0" encoding="utf-8"?><s:Envelope xmlns:s="%s"><s:Body><s:Fault>'
            '<faultcode>s:Client</faultcode><faultstring>%s</faultstring></s:Fault></s:Body></s:Envelope>' % (SOAP, esc(message)))


def orders():
    path = os.path.join(args.folder, 'orders.xml')
    if not os.path.exists(path):
        return []
    root = ET.parse(path).getroot()
    return [o for o in root if o.tag.split('}')[-1] == 'Order']


def order_xml(order, tag='Order'):
    """An order from orders.xml as an element without namespace (the reply's default namespace applies)."""
    def copy(e):
        c = ET.Element(e.tag.split('}')[-1])
        c.text = e.text
        for child in e:
            c.append(copy(child))
        return c
    c = copy(order)
    c.tag = tag
    return ET.tostring(c, encoding='unicode')


def save():
    with open(os.path.join(args.folder, 'state.json'), 'w') as f:
        json.dump({'catalog': {k: {s: {'id': v['id'], 'hash': v['hash'], 'xml': v['xml']} for s, v in d.items()}
                               for k, d in state['catalog'].items() if d},
                   'synced_orders': state['synced_orders']}, f, ensure_ascii=False, indent=1)


def start_sync(req):
    tid = len(state['transactions']) + 1
    state['transactions'][tid] = {'sent': {}, 'results': []}
    return '<scSoapApiStartSyncTransactionResponse xmlns="%s"><SyncTransactionId>%d</SyncTransactionId>' \
           '</scSoapApiStartSyncTransactionResponse>' % (NS, tid)


def add_sync_info(req):
    t = state['transactions'][int(text(req, 'SyncTransactionId'))]
    for child in req:
        name = child.tag.split('}')[-1]
        if name.endswith('SyncInfo'):
            kind = name[:-len('SyncInfo')]
            t['sent'].setdefault(kind, {})[text(child, kind + 'SyncId')] = text(child, 'HashCode', '')
    return '<scSoapApiAddSyncInfoResponse xmlns="%s" />' % NS


def perform_sync(req):
    t = state['transactions'][int(text(req, 'SyncTransactionId'))]
    return_non_synced = text(req, 'ReturnNonSynced', 'false') == 'true'
    results = []
    for kind in SYNC_ORDER:
        if kind not in t['sent']:
            continue
        held = state['catalog'][kind]
        for sync_id, hash_code in t['sent'][kind].items():
            if sync_id not in held:
                results.append((kind, 'INSERT', 0, sync_id, hash_code))
            elif held[sync_id]['hash'] != hash_code:
                results.append((kind, 'UPDATE', held[sync_id]['id'], sync_id, held[sync_id]['hash']))
        if return_non_synced:
            for sync_id, entity in held.items():
                if sync_id not in t['sent'][kind]:
                    results.append((kind, 'DELETE', entity['id'], sync_id, entity['hash']))
    t['results'] = results
    return '<scSoapApiPerformSyncTransactionResponse xmlns="%s"><OperationsCount>%d</OperationsCount>' \
           '</scSoapApiPerformSyncTransactionResponse>' % (NS, len(results))


def get_sync_results(req):
    t = state['transactions'][int(text(req, 'SyncTransactionId'))]
    per_page = int(text(req, 'OperationsPerPage', '0')) or len(t['results']) or 1
    page = int(text(req, 'PageNumber', '1'))
    chunk = t['results'][(page - 1) * per_page: page * per_page]
    body = ''
    for kind in SYNC_ORDER:
        for k, operation, shop_id, sync_id, hash_code in chunk:
            if k == kind:
                body += '<%sSyncInfoResult><Operation>%s</Operation>%s<%sSyncId>%s</%sSyncId><HashCode>%s</HashCode>' \
                        '</%sSyncInfoResult>' % (kind, operation, ('<%s>%d</%s>' % (idname(kind), shop_id, idname(kind))) if shop_id else '',
                                                 kind, esc(sync_id), kind, esc(hash_code), kind)
    return '<scSoapApiGetSyncTransactionResultsResponse xmlns="%s">%s</scSoapApiGetSyncTransactionResultsResponse>' % (NS, body)


def modify(req):
    results = {}
    for child in req:
        name = child.tag.split('}')[-1]
        if not name.endswith('Operation') or name == 'OrderOperation':
            continue
        kind = name[:-len('Operation')]
        operation = text(child, 'Operation')
        entity = child.find(q(kind))
        info = entity.find(q(kind + 'SyncInfo'))
        sync_id = text(info, kind + 'SyncId')
        held = state['catalog'][kind]
        shop_id = int(text(entity, idname(kind), '0'))
        if operation == 'DELETE':
            shop_id = held.pop(sync_id, {'id': shop_id})['id']
        else:
            if sync_id in held:
                shop_id = held[sync_id]['id']
            else:
                shop_id = state['next_id']
                state['next_id'] += 1
            held[sync_id] = {'id': shop_id, 'hash': text(info, 'HashCode', ''), 'xml': ET.tostring(entity, encoding='unicode')}
        results.setdefault(kind, []).append(
            '<%sOperationResult><Operation>%s</Operation><OperationStatusCode>SUCCESS</OperationStatusCode>'
            '<OperationStatusMessage /><%s>%d</%s><%sSyncId>%s</%sSyncId></%sOperationResult>'
            % (kind, operation, idname(kind), shop_id, idname(kind), kind, esc(sync_id), kind, kind))
    body = ''.join(''.join(results.get(kind, [])) for kind in KINDS)
    return '<scSoapApiModifyResponse xmlns="%s">%s</scSoapApiModifyResponse>' % (NS, body)


def get_operations_log(req):
    body = ''
    for order in orders():
        order_id = int(order.findtext('OrderId'))
        if order_id not in state['synced_orders']:
            body += '<Order><OrderOperationsLogId>%d</OrderOperationsLogId><OrderId>%d</OrderId>' \
                    '<Operation>INSERT</Operation><Timestamp>2026-01-01T00:00:00</Timestamp></Order>' % (order_id, order_id)
    return '<scSoapApiGetOperationsLogResponse xmlns="%s">%s</scSoapApiGetOperationsLogResponse>' % (NS, body)


def with_id(kind, entity):
    """A held entity's XML as the shop gives it out: with its shop id first, an address's customer by shop id."""
    x = ET.fromstring(entity['xml'])
    customer = x.find('CustomerKey/CustomerSyncId')
    if customer is not None and customer.text in state['catalog']['Customer']:
        customer.tag, customer.text = 'CustomerId', str(state['catalog']['Customer'][customer.text]['id'])
    for old in x.findall(idname(kind)):
        x.remove(old)
    shop_id = ET.Element(idname(kind))
    shop_id.text = str(entity['id'])
    x.insert(0, shop_id)
    return ET.tostring(x, encoding='unicode')


def get(req):
    wanted = [int(e.text) for e in req.findall(q('OrderSelector'))]
    body = ''.join(order_xml(o) for o in orders() if int(o.findtext('OrderId')) in wanted)
    selector = req.find(q('CustomerSelector'))
    if selector is not None:
        emails = [e.text for e in selector.findall(q('CustomerEmail'))]
        ids = [int(e.text) for e in selector.findall(q('CustomerId'))]
        for entity in state['catalog']['Customer'].values():
            x = ET.fromstring(entity['xml'])
            if text(x, 'CustomerEmail') in emails or entity['id'] in ids:
                body += with_id('Customer', entity)
    selector = req.find(q('CustomerAddressSelector'))
    if selector is not None:
        ids = [int(e.text) for e in selector.findall(q('CustomerAddressId'))]
        body += ''.join(with_id('CustomerAddress', e) for e in state['catalog']['CustomerAddress'].values() if e['id'] in ids)
    return '<scSoapApiGetResponse xmlns="%s">%s</scSoapApiGetResponse>' % (NS, body)


def mark_synced(req):
    for order in req:
        state['synced_orders'].append(int(text(order, 'OrderId')))
    return '<scSoapApiMarkOperationsLogSyncedResponse xmlns="%s" />' % NS


CALLS = {'scSoapApiStartSyncTransactionRequest': start_sync, 'scSoapApiAddSyncInfoRequest': add_sync_info,
         'scSoapApiPerformSyncTransactionRequest': perform_sync,
         'scSoapApiGetSyncTransactionResultsRequest': get_sync_results, 'scSoapApiModifyRequest': modify,
         'scSoapApiGetOperationsLogRequest': get_operations_log, 'scSoapApiGetRequest': get,
         'scSoapApiMarkOperationsLogSyncedRequest': mark_synced}


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        data = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        root = ET.fromstring(data)
        for e in root.iter():
            e.tag = e.tag.split('}')[-1]
        header = root.find('Header')
        request = root.find('Body')[0]
        name = request.tag
        with lock:
            with open(os.path.join(args.folder, 'calls.log'), 'a') as log:
                log.write(name + ' ' + data.decode('utf-8') + '\n')
            credentials = header.find(q('scSoapApiRequestHeader')) if header is not None else None
            if credentials is None or text(credentials, 'Username') != args.username or text(credentials, 'Password') != args.password:
                status, reply = 500, fault('wrong credentials')
            else:
                status, reply = 200, envelope(CALLS[name](request), name == 'scSoapApiGetOperationsLogRequest')
                save()
        reply = reply.encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(reply)))
        self.end_headers()
        self.wfile.write(reply)

    def log_message(self, *a):
        pass


def main():
    global args
    p = argparse.ArgumentParser()
    p.add_argument('--port', type=int, default=8092)
    p.add_argument('--folder', default='/tmp/obviza-soap')
    p.add_argument('--username', default='shop')
    p.add_argument('--password', default='s3cret')
    args = p.parse_args()
    os.makedirs(args.folder, exist_ok=True)
    server = ThreadingHTTPServer(('127.0.0.1', args.port), Handler)
    print('ready', flush=True)
    server.serve_forever()


if __name__ == '__main__':
    main()
