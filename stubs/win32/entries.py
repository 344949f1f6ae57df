#!/usr/bin/env python3
# Lists every native entry point the VB sources name (dll, entry, charset, file:line), so the
# stand-in can be checked against them: entries.py SRC_DIR [--check OUT_DIR]
import os, re, sys, subprocess
src = sys.argv[1] if len(sys.argv) > 1 else 'src'
dec = re.compile(r'Declare\s+(?:(Unicode|Ansi|Auto)\s+)?(?:Function|Sub)\s+(\w+)\s+Lib\s+"([^"]+)"(?:\s+Alias\s+"([^"]+)")?', re.I)
dll = re.compile(r'DllImport\(\s*"([^"]+)"([^>]*)>', re.I)
ep = re.compile(r'EntryPoint\s*:=\s*"([^"]+)"', re.I)
cs = re.compile(r'CharSet\s*:=\s*CharSet\.(\w+)', re.I)
fn = re.compile(r'(?:Function|Sub)\s+(\w+)\s*\(', re.I)
out = set()
for root, _, files in os.walk(src):
    for f in files:
        if not f.lower().endswith('.vb'): continue
        p = os.path.join(root, f)
        lines = open(p, encoding='utf-8-sig', errors='replace').read().split('\n')
        for i, l in enumerate(lines):
            if l.lstrip().startswith("'"): continue
            m = dec.search(l)
            if m:
                out.add((m.group(3), m.group(4) or m.group(2), m.group(1) or 'Ansi', '%s:%d' % (p, i + 1)))
                continue
            m = dll.search(l + ' '.join(lines[i+1:i+3]))
            if m:
                e = ep.search(m.group(2)); c = cs.search(m.group(2))
                name = e.group(1) if e else None
                if not name:
                    for j in range(i, min(i + 6, len(lines))):
                        k = fn.search(lines[j])
                        if k: name = k.group(1); break
                out.add((m.group(1), name, c.group(1) if c else 'Ansi', '%s:%d' % (p, i + 1)))
rows = sorted(out, key=lambda r: (r[0].lower(), r[0], r[1]))
if '--check' in sys.argv:
    od = sys.argv[sys.argv.index('--check') + 1]; bad = 0
    for d, e, c, w in rows:
        so = os.path.join(od, 'lib' + re.sub(r'\.dll$', '', d, flags=re.I) + '.so')
        if not os.path.exists(so): print('MISSING LIB', so, e, w); bad += 1; continue
        syms = subprocess.run(['nm', '-D', '--defined-only', so], capture_output=True, text=True).stdout.split()
        if e not in syms: print('MISSING', d, e, w); bad += 1
    print('%d entries, %d missing' % (len(rows), bad)); sys.exit(1 if bad else 0)
for r in rows: print('\t'.join(r))
