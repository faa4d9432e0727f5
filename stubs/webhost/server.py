#!/usr/bin/env python3
"""Stand-in for the company's web hosts (and the Slack webhook host), for tests and local runs.

One small HTTPS server on 127.0.0.1:443 (the other ports in xCore/src/xGateway/modGateway.vb, e.g.
x1.belvilix.com:60443, are left closed: a host that refuses). stubs/start.sh points every name in hosts.txt
at 127.0.0.1, makes the certificate (run/server.crt) and starts this. Routes are chosen by path, on every name:

  GET  dl/updater.exe                          the built Updater/src/bin/{Release,Debug}/net48/updater.exe
  GET  dl/{stable|beta}/{x64|x86}/{dotnet}/F   layout A (Updater Utilities.Download): F = an updater exe name
                                               -> the built updater; F = P.zip -> package P at its latest version
                                               in data/versions.txt for that os/dotnet/release
  GET  dl/P/V/P_V_OS_NET[-REL].zip             layout B (Updater DownloadingPanel): package P at that version,
                                               only if data/versions.txt lists it
  POST versions/P                              the comma list of P's versions from data/versions.txt (404 if none)
  POST report                                  gateway report: rows of data/transactions.csv for xKey, filtered
                                               by xCommand, xInvoice, xRefNum, xBeginDate..xEndDate, columns
                                               xFields (+ xVoid, xEnteredDate); answer url-encoded xResult/xStatus/xError/
                                               xErrorCode/xRefNum/xReportData (JSON rows)
  POST services/T/B/X                          Slack incoming webhook: the JSON payload is appended to
                                               run/slack.jsonl, answer "ok" (400 invalid_payload / no_text)
  GET  ShortUrl/CreateLink?TargetUrl=U         makes a short code (run/shorturls.json) -> {"Result":"A","Link":code}
  GET  s/CODE                                  302 to the target when it is a local name, else 200 with it as body
  POST uniqueid                                body {"Service":S}: next number of S's counter (run/uniqueids.json)
  GET  anything else                           files under data/static/ and run/static/ (firmware images,
                                               pe/bbpos/localemv.pfx made by start.sh)

A package P is the plain folder data/packages/P zipped on the fly, plus version.txt holding the version;
an empty *.exe in it stands for a program and is filled with run/program.exe (data/program.cs, built by
start.sh). Nothing here opens a connection to anywhere.
"""
import csv, http.server, io, json, os, re, secrets, socketserver, ssl, sys, threading, time, zipfile
from datetime import datetime
from urllib.parse import parse_qs, urlencode, urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))
DATA, RUN = os.path.join(HERE, 'data'), os.path.join(HERE, 'run')
ROOT = os.path.dirname(os.path.dirname(HERE))
UPDATER_NAMES = ('updater', 'bbpos', 'emvzero', 'dalsafenrms')  # modUpdater: exe names that are the updater
LOCK = threading.Lock()


def updater_exe():
    for cfg in ('Release', 'Debug'):
        p = os.path.join(ROOT, 'Updater/src/bin', cfg, 'net48/updater.exe')
        if os.path.isfile(p):
            return p


def versions(program):
    """data/versions.txt: 'program: v1, v2, ...' -> list of 'version_os_dotnet[-release]'."""
    with open(os.path.join(DATA, 'versions.txt')) as f:
        for line in f:
            name, _, rest = line.partition(':')
            if name.strip().lower() == program.lower() and not line.startswith('#'):
                return [v.strip() for v in rest.split(',') if v.strip()]
    return []


def vkey(v):
    return [int(x) if x.isdigit() else x for x in v.split('_')[0].split('.')]


def package_zip(program, version):
    folder = os.path.join(DATA, 'packages', program)
    if not os.path.isdir(folder):
        return None
    buf = io.BytesIO()
    with zipfile.ZipFile(buf, 'w', zipfile.ZIP_DEFLATED) as z:
        for base, _, files in os.walk(folder):
            for name in sorted(files):
                path = os.path.join(base, name)
                arc = os.path.relpath(path, folder).replace(os.sep, '/')
                if name.lower().endswith('.exe') and os.path.getsize(path) == 0:
                    path = os.path.join(RUN, 'program.exe')
                z.write(path, arc)
        z.writestr('version.txt', version)
    return buf.getvalue()


def layout_a(release, arch, dotnet, name):
    name = name.lower()
    if name.endswith('.exe') and any(n in name for n in UPDATER_NAMES):
        return updater_exe() and open(updater_exe(), 'rb').read()
    if name.endswith('.zip'):
        program = name[:-4]
        suffix = '' if release == 'stable' else '-' + release
        found = [v for v in versions(program)
                 if re.fullmatch(r'[^_]+_%s_%s%s' % (re.escape(arch), re.escape(dotnet), re.escape(suffix)), v, re.I)]
        if found:
            return package_zip(program, max(found, key=vkey))


def layout_b(program, ver, filename):
    m = re.fullmatch(r'%s_(%s_[^_]+_[^_.]+)\.zip' % (re.escape(program), re.escape(ver)), filename, re.I)
    if m and m.group(1).lower() in (v.lower() for v in versions(program)):
        return package_zip(program.lower(), m.group(1))


# ---- gateway report --------------------------------------------------------------------------------
DATE_FORMATS = ('%Y-%m-%d %H:%M:%S', '%Y-%m-%dT%H:%M:%S', '%Y-%m-%d %H:%M', '%Y-%m-%d', '%m/%d/%Y %I:%M:%S %p',
                '%m/%d/%Y %H:%M:%S', '%m/%d/%Y %I:%M %p', '%m/%d/%Y %H:%M', '%m/%d/%Y', '%Y%m%d%H%M%S')


def parse_date(s):
    s = re.sub(r'\.\d+$', '', s.strip())
    for f in DATE_FORMATS:
        try:
            return datetime.strptime(s, f)
        except ValueError:
            pass
    raise ValueError('Invalid Date: ' + s)


def state(name, change=None):
    """Small stores kept in run/<name>.json; change(data) edits one under the lock and gives the result."""
    path = os.path.join(RUN, name + '.json')
    with LOCK:
        data = json.load(open(path)) if os.path.exists(path) else {}
        if change is None:
            return data
        result = change(data)
        with open(path, 'w') as f:
            json.dump(data, f)
        return result


def next_counter(name, key, start):
    def bump(counters):
        counters[key] = counters.get(key, start) + 1
        return counters[key]
    return state(name, bump)


def report(q):
    def err(msg, code):
        return {'xResult': 'E', 'xStatus': 'Error', 'xError': msg, 'xErrorCode': code,
                'xRefNum': str(next_counter('refnums', 'report', 9000000000))}
    key = q.get('xKey', '')
    with open(os.path.join(DATA, 'transactions.csv'), newline='') as f:
        rows = list(csv.DictReader(l for l in f if not l.startswith('#')))
    if not key:
        return err('Required: xKey', '00001')
    if key not in {r['xKey'] for r in rows}:
        return err('Invalid xKey', '00002')
    command = q.get('xCommand', '').lower().replace('_', ':')
    kinds = {'report:transactions': None, 'report:transaction': None, 'report:all': None,
             'report:approved': 'Approved', 'report:declined': 'Declined'}
    if command not in kinds:
        return err('Unsupported Command: ' + q.get('xCommand', ''), '00003')
    if command == 'report:transaction' and not q.get('xRefNum'):
        return err('Required: xRefNum', '00001')
    try:
        begin = parse_date(q['xBeginDate']) if q.get('xBeginDate') else None
        end = parse_date(q['xEndDate']) if q.get('xEndDate') else None
    except ValueError as e:
        return err(str(e), '00004')
    columns = [c for c in rows[0] if c != 'xKey']
    fields = [x.strip() for x in q.get('xFields', '').split(',') if x.strip()] or columns
    bad = [x for x in fields if x not in columns]
    if bad:
        return err('Invalid Field: ' + ','.join(bad), '00005')
    fields += [x for x in ('xVoid', 'xEnteredDate') if x not in fields]  # the callers filter and sort on these
    out = []
    for r in rows:
        when = parse_date(r['xEnteredDate'])
        if (r['xKey'] == key and (not q.get('xInvoice') or r['xInvoice'] == q['xInvoice'])
                and (not q.get('xRefNum') or r['xRefNum'] == q['xRefNum'])
                and (begin is None or when >= begin) and (end is None or when <= end)
                and (kinds[command] is None or r['xResponseResult'] == kinds[command])):
            out.append({x: r[x] for x in fields})
    return {'xResult': 'A', 'xStatus': 'Approved', 'xError': '', 'xErrorCode': '00000',
            'xRefNum': str(next_counter('refnums', 'report', 9000000000)), 'xReportData': json.dumps(out, separators=(',', ':'))}


# ---- short URLs, unique IDs, Slack ------------------------------------------------------------------
def local_names():
    with open(os.path.join(HERE, 'hosts.txt')) as f:
        return {l.split('#')[0].strip().lower() for l in f} | {'localhost', '127.0.0.1'}


def shorturl_create(target):
    u = urlsplit(target)
    if u.scheme not in ('http', 'https') or not u.netloc:
        return {'Result': 'E', 'Error': 'Invalid TargetUrl: ' + target}

    def add(links):
        code = next((c for c, t in links.items() if t == target), None)
        while code is None:
            c = re.sub(r'[-_]', '', secrets.token_urlsafe(6))[:6]
            code = c if len(c) == 6 and c not in links else None
        links[code] = target
        return code
    return {'Result': 'A', 'Error': '', 'Link': state('shorturls', add)}


class Handler(http.server.BaseHTTPRequestHandler):
    server_version = 'belvilix-standin/1'

    def send(self, code, body, ctype='text/plain; charset=utf-8', headers=()):
        if isinstance(body, str):
            body = body.encode()
        self.send_response(code)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(body)))
        for k, v in headers:
            self.send_header(k, v)
        self.end_headers()
        if self.command != 'HEAD':
            self.wfile.write(body)

    def body(self):
        n = int(self.headers.get('Content-Length') or 0)
        return self.rfile.read(n) if n else b''

    def do_HEAD(self):
        self.do_GET()

    def do_GET(self):
        url = urlsplit(self.path)
        p = url.path.lstrip('/')
        q = {k: v[-1] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        parts = p.split('/')
        data = None
        if p.lower() == 'dl/updater.exe':
            data = updater_exe() and open(updater_exe(), 'rb').read()
        elif len(parts) == 5 and parts[0] == 'dl' and parts[1].lower() in ('stable', 'beta'):
            data = layout_a(parts[1].lower(), parts[2], parts[3], parts[4])
        elif len(parts) == 4 and parts[0] == 'dl':
            data = layout_b(parts[1], parts[2], parts[3])
        elif p.lower() == 'shorturl/createlink':
            return self.send(200, json.dumps(shorturl_create(q.get('TargetUrl', ''))), 'application/json')
        elif len(parts) == 2 and parts[0] == 's':
            links = state('shorturls')
            if parts[1] not in links:
                return self.send(404, 'Link not found')
            target = links[parts[1]]
            if (urlsplit(target).hostname or '').lower() in local_names():
                return self.send(302, target, headers=[('Location', target)])
            return self.send(200, target)  # never send a client off this machine
        else:
            for base in (os.path.join(DATA, 'static'), os.path.join(RUN, 'static')):
                f = os.path.normpath(os.path.join(base, p))
                if f.startswith(base + os.sep) and os.path.isfile(f):
                    data = open(f, 'rb').read()
        if data is None:
            return self.send(404, 'Not Found: /' + p)
        self.send(200, data, 'application/octet-stream')

    def do_POST(self):
        url = urlsplit(self.path)
        p = url.path.strip('/')
        raw = self.body()
        parts = p.split('/')
        if len(parts) == 2 and parts[0].lower() == 'versions':
            v = versions(parts[1])
            return self.send(200, ','.join(v)) if v else self.send(404, 'Unknown program: ' + parts[1])
        if p.lower() == 'report':
            q = {k: v[-1] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
            q.update({k: v[-1] for k, v in parse_qs(raw.decode('utf-8', 'replace'), keep_blank_values=True).items()})
            return self.send(200, urlencode(report(q)), 'application/x-www-form-urlencoded')
        if parts[0] == 'services':
            if len(parts) != 4 or not all(parts):
                return self.send(404, 'no_service')
            try:
                payload = json.loads(raw.decode('utf-8'))
            except ValueError:
                return self.send(400, 'invalid_payload')
            if not isinstance(payload, dict) or not (payload.get('text') or payload.get('attachments')):
                return self.send(400, 'no_text')
            rec = {'time': datetime.now().isoformat(timespec='seconds'),
                   'url': 'https://%s/%s' % (self.headers.get('Host', ''), p), 'payload': payload}
            with LOCK, open(os.path.join(RUN, 'slack.jsonl'), 'a') as f:
                f.write(json.dumps(rec) + '\n')
            return self.send(200, 'ok', 'text/html')
        if p.lower() == 'uniqueid':
            try:
                service = json.loads(raw.decode('utf-8')).get('Service', '')
            except (ValueError, AttributeError):
                service = ''
            if not service:
                return self.send(400, 'Required: Service')
            return self.send(200, str(next_counter('uniqueids', service, 0)))
        self.send(404, 'Not Found: /' + p)

    def log_message(self, fmt, *args):
        host = getattr(self, 'headers', None) and self.headers.get('Host', '-')
        sys.stderr.write('%s %s %s\n' % (time.strftime('%Y-%m-%d %H:%M:%S'), host or '-', fmt % args))


class Server(socketserver.ThreadingMixIn, http.server.HTTPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    ctx.load_cert_chain(os.path.join(RUN, 'server.crt'), os.path.join(RUN, 'server.key'))
    server = Server(('127.0.0.1', 443), Handler)
    server.socket = ctx.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
    with open(os.path.join(RUN, 'webhost.pid'), 'w') as f:
        f.write(str(os.getpid()))
    server.serve_forever()


if __name__ == '__main__':
    main()
