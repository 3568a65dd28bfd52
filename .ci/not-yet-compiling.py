#!/usr/bin/env python3
"""Rewrites 007's NotYetCompiling.props: builds the platform with every file in,
leaves out each file that the build reports an error in, and builds again until the build passes.
Usage: python3 .ci/not-yet-compiling.py [--keep]   (--keep starts from the current lists)"""
import os, re, subprocess, sys
root = os.path.dirname(os.path.dirname(os.path.abspath(__file__)))
projects = [('007_CalvefenVisionPlatform/src', 'CalvefenVisionPlatform.vbproj')]
err = re.compile(r'^(.*?\.(?:vb|Vb|VB))\(\d+,\d+\): error BC\d+.*\[(.*?)\]$', re.M)

def write(props, files):
    rows = ''.join('    <Compile Remove="%s" />\n' % f for f in sorted(files))
    with open(props, 'w') as f:
        f.write('<Project>\n  <!-- Files that do not compile yet; every change shrinks this list. -->\n'
                '  <ItemGroup>\n%s  </ItemGroup>\n</Project>\n' % rows)

def current(props):
    return set(re.findall(r'Compile Remove="([^"]+)"', open(props).read())) if os.path.exists(props) else set()

for folder, name in projects:
    src = os.path.join(root, folder)
    props = os.path.join(src, 'NotYetCompiling.props')
    out_set = current(props) if '--keep' in sys.argv else set()
    while True:
        write(props, out_set)
        out = subprocess.run(['dotnet', 'build', os.path.join(src, name), '-v', 'q', '-nologo', '--artifacts-path',
                              os.environ.get('ARTIFACTS', '/tmp/nyc-artifacts')], capture_output=True, text=True).stdout
        bad = {os.path.relpath(os.path.normpath(f), src).replace(os.sep, '/')
               for f, proj in err.findall(out) if os.path.normpath(proj) == os.path.join(src, name)}
        print('%s left out: %d, failing now: %d' % (name, len(out_set), len(bad)), flush=True)
        if not bad:
            if 'Build succeeded' not in out:
                sys.exit(out[-3000:])
            break
        out_set |= bad
