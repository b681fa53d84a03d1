#!/usr/bin/env python3
"""Creates BrisaTec.mdb and BrisaTecReport.mdb (SQLite files) in the given folder from the SQL files beside this script, when missing.
The seeded server row takes the name of this machine, under which the site looks its server up (MachineInfo.GetName)."""
import os, socket, sqlite3, sys

folder = sys.argv[1]
os.makedirs(folder, exist_ok=True)
for name in ('BrisaTec', 'BrisaTecReport'):
    db = os.path.join(folder, name + '.mdb')
    if not os.path.exists(db):
        with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), name + '.sql'), encoding='utf-8') as f, sqlite3.connect(db) as cn:
            cn.executescript(f.read())
            if name == 'BrisaTec':
                cn.execute("UPDATE AV_Servers SET ServerName=? WHERE ServerName='localhost'", (socket.gethostname(),))
        print('created', db)
