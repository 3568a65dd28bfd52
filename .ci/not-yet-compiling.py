#!/usr/bin/env python3
"""Rewrites 007's NotYetCompiling.props: builds the platform with every file in, leaves out each
file that the build reports an error in, and builds again until the build passes.
Usage: python3 .ci/not-yet-compiling.py [--keep]   (--keep starts from the current list)"""
import os, re, subprocess, sys
root = os.path.dirname(os.path.dirname(os.path.abspath(__file__)))
src = os.path.join(root, '007_CalvefenVisionPlatform', 'src')
props = os.path.join(src, 'NotYetCompiling.props')
err = re.compile(r'^(.*?\.(?:vb|Vb|VB))\(\d+,\d+\): error BC\d+', re.M)

def write(files):
    rows = ''.join('    <Compile Remove="%s" />\n' % f for f in sorted(files))
    with open(props, 'w') as f:
        f.write('<Project>\n  <!-- 007 files that do not compile yet; every change shrinks this list. -->\n'
                '  <ItemGroup>\n%s  </ItemGroup>\n</Project>\n' % rows)

def current():
    return set(re.findall(r'Compile Remove="([^"]+)"', open(props).read())) if os.path.exists(props) else set()

def build():
    out = subprocess.run(['dotnet', 'build', os.path.join(src, 'CalvefenVisionPlatform.vbproj'), '-v', 'q',
                          '-nologo', '--artifacts-path', os.environ.get('ARTIFACTS', '/tmp/nyc-artifacts')],
                         capture_output=True, text=True).stdout
    bad = {os.path.relpath(os.path.normpath(m), src).replace(os.sep, '/') for m in err.findall(out)}
    return out, bad

out_set = current() if '--keep' in sys.argv else set()
while True:
    write(out_set)
    out, bad = build()
    print('left out: %d, failing now: %d' % (len(out_set), len(bad)), flush=True)
    if not bad:
        if 'error' in out and 'Build succeeded' not in out:
            sys.exit(out[-3000:])
        break
    out_set |= bad
