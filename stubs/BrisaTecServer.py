#!/usr/bin/env python3
"""Stands in for BrisaTecServer.exe (the analysis server, AVS) and BrisaTecManager.exe (the manager) as the
service commands of the site see them: listens on 127.0.0.1 at the setting Port_AVS and answers one line
"command<TAB>key=value..." per connection. It keeps whether the AVS is started, starts AVTasksManager with the
setting AVTasksManagerCommand and stops what it started; AVTasksManager's state is whether its port answers."""
import os, shlex, signal, socket, subprocess, sys, time, xml.etree.ElementTree as ET
from xml.sax.saxutils import quoteattr

PATH = os.environ.get('BRISATEC_SETTINGS') or os.path.join(os.path.dirname(os.path.dirname(os.path.abspath(__file__))), 'BrisaTec.settings.xml')
avs, avt, cfg = True, None, {}

def load():
    root = os.path.dirname(os.path.abspath(PATH))
    cfg.clear()
    cfg.update({e.get('key'): e.get('value').replace('{root}', root).replace('\\', '/') for e in ET.parse(PATH).getroot().iter('add')})

def answers(port):
    try:
        socket.create_connection(('127.0.0.1', int(port or 0)), 1).close()
        return True
    except (OSError, ValueError):
        return False

def start_avt():
    global avt
    if not answers(cfg.get('Port_AvTasksManager')) and cfg.get('AVTasksManagerCommand'):
        avt = subprocess.Popen(shlex.split(cfg['AVTasksManagerCommand']), start_new_session=True, stdout=subprocess.DEVNULL, stderr=subprocess.DEVNULL)
        avt.port = cfg.get('Port_AvTasksManager')
        for _ in range(30):
            if answers(cfg.get('Port_AvTasksManager')): break
            time.sleep(0.5)

def stop_avt():
    global avt
    if avt and avt.poll() is None:
        os.killpg(avt.pid, signal.SIGTERM)
        avt.wait()
        for _ in range(60):  # the program ends after the group's leader (xvfb-run): wait until its port is free
            if not answers(avt.port): break
            time.sleep(0.25)
    avt = None

def forward(line):
    try:
        with socket.create_connection(('127.0.0.1', int(cfg.get('Port_AvTasksManager') or 0)), 2) as s: s.sendall(line.encode() + b'\n')
    except (OSError, ValueError):
        pass

def handle(cmd, *params):
    global avs
    if cmd in ('StartAVS', 'RestartAVS'): avs = True
    elif cmd == 'StopAVS': avs = False
    elif cmd == 'StartAVTasks': start_avt()
    elif cmd == 'StopAVTasks': stop_avt()
    elif cmd == 'RestartAVTasks': stop_avt(); load(); start_avt()
    elif cmd == 'ReloadSettings': load(); forward(cmd)
    elif cmd == 'DwndManifest':
        folder = os.path.join(cfg.get('UploadDirectory', ''), 'ServerResources')
        os.makedirs(folder, exist_ok=True)
        with open(os.path.join(folder, 'ManifestVersion.xml'), 'w') as f: f.write('<Manifest Version=%s Date=%s/>' % (quoteattr(cfg.get('AppRelease', '')), quoteattr(time.strftime('%Y-%m-%d %H:%M:%S'))))
    elif cmd == 'GetServerState':
        state = {'BrisaTecServer': avs, 'AVTasksManager': answers(cfg.get('Port_AvTasksManager'))}
        return '<HashList>%s</HashList>' % ''.join('<Item Key="%s" Value="%s"/>' % (k, 'Started' if v else 'Stopped') for k, v in state.items())
    elif cmd == 'GetDirContent':
        # The folders and the files of the asked kind in DirPath: <HashList> of full path -> "dir" or "file".
        p = dict(x.split('=', 1) for x in params if '=' in x)
        d = p.get('DirPath', ''); folder = d.replace('\\', '/')
        ext = ('.qes', '.qew', '.qem', '.pkd', '.sav') if 'syvonixSurvey' in p else ('.mdd',) if 'dimensionSurvey' in p else ('.png', '.jpg', '.jpeg', '.gif') if 'images' in p else ''
        names = sorted(os.listdir(folder)) if os.path.isdir(folder) else []
        isdir = lambda n: os.path.isdir(os.path.join(folder, n))
        return '<HashList>%s</HashList>' % ''.join('<Item Key=%s Value="%s"/>' % (quoteattr(d + n), 'dir' if isdir(n) else 'file') for n in names if isdir(n) or n.lower().endswith(ext))
    return ''

def serve():
    load()
    if cfg.get('AutoStartAVTasks', '0') not in ('', '0'): start_avt()
    signal.signal(signal.SIGTERM, lambda *a: (stop_avt(), sys.exit(0)))
    port, server, stamp = None, None, None
    while True:
        if os.path.getmtime(PATH) != stamp:
            stamp = os.path.getmtime(PATH)
            load()
        if cfg.get('Port_AVS') != port:
            if server: server.close()
            port = cfg.get('Port_AVS')
            server = socket.create_server(('127.0.0.1', int(port)))
            server.settimeout(1)
        try:
            conn, _ = server.accept()
        except socket.timeout:
            continue
        with conn:
            conn.settimeout(5)
            try:
                line = conn.makefile(encoding='utf-8').readline().strip()
                conn.sendall(handle(*line.split('\t')).encode('utf-8'))
            except OSError:
                pass

if __name__ == '__main__':
    serve()
