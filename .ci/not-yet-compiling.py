#!/usr/bin/env python3
"""Rewrites 007's NotYetCompiling.props: builds the platform with every file in,
leaves out each file that the build reports an error in, and builds again until the build passes.
Usage: python3 .ci/not-yet-compiling.py [--keep]   (--keep starts from the current list)"""
import os, re, subprocess, sys
root = os.path.dirname(os.path.dirname(os.path.abspath(__file__)))
src = os.path.join(root, '007_CalvefenVisionPlatform', 'src')
project = os.path.join(src, 'CalvefenVisionPlatform.vbproj')
props = os.path.join(src, 'NotYetCompiling.props')
err = re.compile(r'^(.*?\.(?:vb|Vb|VB))\(\d+,\d+\): error BC\d+', re.M)

def write(files):
    rows = ''.join('    <Compile Remove="%s" />\n' % f for f in sorted(files))
    with open(props, 'w') as f:
        f.write('<Project>\n  <!-- Files that do not compile yet; every change shrinks this list. -->\n'
                '  <ItemGroup>\n%s  </ItemGroup>\n</Project>\n' % rows)

out_set = set(re.findall(r'Compile Remove="([^"]+)"', open(props).read())) if '--keep' in sys.argv else set()
while True:
    write(out_set)
    out = subprocess.run(['dotnet', 'build', project, '-v', 'q', '-nologo', '--artifacts-path',
                          os.environ.get('ARTIFACTS', '/tmp/nyc-artifacts')], capture_output=True, text=True).stdout
    bad = {os.path.relpath(os.path.normpath(f), src).replace(os.sep, '/') for f in err.findall(out)}
    print('left out: %d, failing now: %d' % (len(out_set), len(bad)), flush=True)
    if not bad:
        if 'Build succeeded' not in out:
            sys.exit(out[-3000:])
        break
    out_set |= bad
