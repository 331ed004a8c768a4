#!/usr/bin/env python3
"""Stand-in for the web services the programs talk to, which this machine can't reach.

It is one local HTTP proxy: http_proxy and https_proxy point at it. HTTPS hosts come through
CONNECT and their TLS is ended with a certificate of a local CA that Mono trusts (run.sh makes
both). It answers only the hosts below, from clips that ffmpeg makes at its first start, listed in
catalog.json; ids, sizes, lengths and bit rates are read from the files.
- YouTube (www.youtube.com, youtube.com, img.youtube.com): what YoutubeExplode 6.6.2 asks for video
  details, stream manifests and bytes, captions, playlists and their videos; thumbnails.
- This machine's own site (127.0.0.1, outside the proxy): a page per HLS clip that yt-dlp's generic
  extractor reads (JSON-LD pointing at an HLS master playlist), the playlists and segments.
- Hotstar (getcdn.hotstar.com, account.hotstar.com, hotstar.akamaized.net) and Voot (wapi.voot.com,
  cdnapi.voot.com), plain HTTP at the addresses that Common names: a page id's playback address and
  details, a media's details and flavours, and the HLS clips: a master playlist whose variants
  follow the bit-rate list in its path, setting the hdntl and _alid_ cookies, variant playlists with
  absolute segment links, the segments.

usage: standin.py CATALOG MEDIA_DIR PORT CERT_PEM
"""
import glob
import hashlib
import http.server
import json
import os
import shutil
import ssl
import subprocess
import sys
import time
import urllib.parse

CATALOG, MEDIA, PORT, CERT = sys.argv[1], sys.argv[2], int(sys.argv[3]), sys.argv[4]
SITE_HOSTS = ('127.0.0.1', 'localhost')
ITAGS = {144: 160, 240: 133, 360: 134, 480: 135, 720: 136, 1080: 137}
VISITOR = ")]}'[[0,0,[[[0,0,0,0,0,0,0,0,0,0,0,0,0,\"VISITOR\"]]]]]"


def ffmpeg(path, *args):
    """Makes path once (later starts reuse it); a half-made file never takes its name."""
    if os.path.exists(path):
        return
    if path.endswith('index.m3u8'):  # an HLS folder is made whole, then renamed
        folder = os.path.dirname(path)
        part = folder + '.part'
        shutil.rmtree(part, ignore_errors=True)
        os.makedirs(part)
        subprocess.run(['ffmpeg', '-v', 'error', '-y', *args, '-f', 'hls', '-hls_time', '2', '-hls_list_size', '0',
                        '-hls_segment_filename', part + '/seg%d.ts', part + '/index.m3u8'], check=True)
        os.rename(part, folder)
        return
    os.makedirs(os.path.dirname(path), exist_ok=True)
    part = path + '.part'
    subprocess.run(['ffmpeg', '-v', 'error', '-y', *args, '-f', 'mp4' if path.endswith(('.mp4', '.m4a')) else 'image2',
                    part], check=True)
    os.rename(part, path)


def probe(path):
    out = subprocess.run(['ffprobe', '-v', 'error', '-show_format', '-show_streams', '-of', 'json', path],
                         capture_output=True, check=True).stdout
    return json.loads(out)


def picture(seconds, width, height):
    return ['-f', 'lavfi', '-i', f'testsrc2=size={width}x{height}:rate=25:duration={seconds}']


def tone(seconds, frequency):
    return ['-f', 'lavfi', '-i', f'sine=frequency={frequency}:duration={seconds}']


H264 = ['-c:v', 'libx264', '-preset', 'ultrafast', '-pix_fmt', 'yuv420p', '-g', '50']


def make_media(catalog):
    for v in catalog['youtube']:
        base = f"{MEDIA}/youtube/{v['id']}"
        for h in v['heights']:
            ffmpeg(f'{base}.{h}.mp4', *picture(v['seconds'], h * 16 // 9 // 2 * 2, h), *H264, '-an')
        ffmpeg(f'{base}.m4a', *tone(v['seconds'], v['tone']), '-c:a', 'aac', '-b:a', '128k')
        ffmpeg(f'{base}.jpg', *picture(1, 1280, 720), '-frames:v', '1')
    for s in catalog['hls']:
        base = f"{MEDIA}/hls/{s['name']}"
        for rate, (w, h) in s['variants'].items():
            ffmpeg(f'{base}/{rate}/index.m3u8', *picture(s['seconds'], w, h), *tone(s['seconds'], s['tone']), *H264,
                   '-b:v', f'{rate}k', '-c:a', 'aac', '-b:a', '64k', '-shortest')
        ffmpeg(f'{base}/poster.jpg', *picture(1, 640, 360), '-frames:v', '1')


def read_youtube(catalog):
    """The videos as the media files give them: {id: {meta, seconds, streams, date}}."""
    meta = {v['id']: v for v in catalog['youtube']}
    videos = {}
    for path in sorted(glob.glob(f'{MEDIA}/youtube/*.*')):
        vid, kind = os.path.basename(path).split('.', 1)
        video = videos.setdefault(vid, {'meta': meta[vid], 'streams': [], 'seconds': 0})
        if kind == 'jpg':
            video['thumbnail'] = path
            continue
        info = probe(path)
        stream, fmt = info['streams'][0], info['format']
        video['seconds'] = max(video['seconds'], float(fmt['duration']))
        video['date'] = time.strftime('%Y-%m-%d', time.gmtime(os.path.getmtime(path)))
        s = {'path': path, 'size': os.path.getsize(path), 'bitrate': int(fmt['bit_rate'])}
        if stream['codec_type'] == 'video':
            s.update(itag=ITAGS[stream['height']], width=stream['width'], height=stream['height'],
                     mime='video/mp4; codecs="avc1.42001e"')
        else:
            s.update(itag=140, mime='audio/mp4; codecs="mp4a.40.2"')
        video['streams'].append(s)
    return videos


def read_hls(catalog):
    """The HLS clips: {name: {meta, variants: {rate: {width, height, fps, bandwidth, codec, segments}}}}."""
    sets = {}
    for s in catalog['hls']:
        variants = {}
        for rate in s['variants']:
            folder = f"{MEDIA}/hls/{s['name']}/{rate}"
            lines = open(f'{folder}/index.m3u8').read().split('\n')
            segments = [line for line in lines if line.endswith('.ts')]
            seconds = sum(float(line[8:].rstrip(',')) for line in lines if line.startswith('#EXTINF:'))
            size = sum(os.path.getsize(f'{folder}/{name}') for name in segments)
            video = next(x for x in probe(f'{folder}/{segments[0]}')['streams'] if x['codec_type'] == 'video')
            num, den = video['r_frame_rate'].split('/')
            variants[int(rate)] = {'width': video['width'], 'height': video['height'], 'fps': int(num) // int(den),
                                   'bandwidth': int(size * 8 / seconds), 'seconds': seconds, 'lines': lines,
                                   'codec': f"{video['codec_name']} {video.get('profile', '')}".strip()}
        sets[s['name']] = {'meta': s, 'variants': variants}
    return sets


CATALOG_DATA = json.load(open(CATALOG, encoding='utf-8'))
make_media(CATALOG_DATA)
VIDEOS = read_youtube(CATALOG_DATA)
HLS = read_hls(CATALOG_DATA)
PLAYLISTS = {p['id']: p for p in CATALOG_DATA['playlists']}
HOTSTAR = {h['id']: h for h in CATALOG_DATA['hotstar']}
VOOT = {v['id']: v for v in CATALOG_DATA['voot']}
STREAM_HOST = 'hotstar.akamaized.net'


def text(value):
    return {'simpleText': value}


def thumbnails(vid):
    return {'thumbnails': [{'url': f'https://img.youtube.com/vi/{vid}/maxresdefault.jpg', 'width': 1280, 'height': 720}]}


def player_response(vid):
    video = VIDEOS.get(vid)
    if not video:
        return {'playabilityStatus': {'status': 'ERROR', 'reason': 'Video unavailable'}}
    meta = video['meta']
    formats = []
    for s in video['streams']:
        f = {'itag': s['itag'], 'url': f"https://www.youtube.com/videoplayback?id={vid}&itag={s['itag']}",
             'mimeType': s['mime'], 'bitrate': s['bitrate'], 'contentLength': str(s['size'])}
        if 'height' in s:
            f.update(width=s['width'], height=s['height'], fps=25, qualityLabel=f"{s['height']}p")
        formats.append(f)
    response = {
        'playabilityStatus': {'status': 'OK'},
        'videoDetails': {'videoId': vid, 'title': meta['title'], 'author': meta['channel'],
                         'channelId': meta['channelId'], 'lengthSeconds': str(round(video['seconds'])),
                         'thumbnail': thumbnails(vid), 'shortDescription': '', 'viewCount': '0'},
        'microformat': {'playerMicroformatRenderer': {'uploadDate': video['date']}},
        'streamingData': {'formats': [], 'adaptiveFormats': formats},
    }
    if 'captions' in meta:
        c = meta['captions']
        response['captions'] = {'playerCaptionsTracklistRenderer': {'captionTracks': [{
            'baseUrl': f"https://www.youtube.com/api/timedtext?v={vid}&lang={c['lang']}",
            'languageCode': c['lang'], 'name': text(c['name']), 'vssId': '.' + c['lang']}]}}
    return response


def watch_page(vid):
    response = player_response(vid)
    og = f'<meta property="og:url" content="https://www.youtube.com/watch?v={vid}">' if vid in VIDEOS else ''
    return (f'<!DOCTYPE html><html><head>{og}</head><body><div id="player"></div>'
            f'<script>var ytInitialPlayerResponse = {json.dumps(response)};</script></body></html>')


def playlist_browse(browse_id):
    p = PLAYLISTS.get(browse_id[2:])
    if not p:
        return {}
    owner = {'title': text(p['channel']), 'navigationEndpoint': {'browseEndpoint': {'browseId': p['channelId']}}}
    return {'sidebar': {'playlistSidebarRenderer': {'items': [
        {'playlistSidebarPrimaryInfoRenderer': {'title': text(p['title'])}},
        {'playlistSidebarSecondaryInfoRenderer': {'videoOwner': {'videoOwnerRenderer': owner}}}]}}}


def playlist_next(list_id):
    p = PLAYLISTS.get(list_id)
    if not p:
        return {}
    items = []
    for index, vid in enumerate(p['videos']):
        video = VIDEOS[vid]
        byline = {'runs': [{'text': video['meta']['channel'],
                            'navigationEndpoint': {'browseEndpoint': {'browseId': video['meta']['channelId']}}}]}
        items.append({'playlistPanelVideoRenderer': {
            'videoId': vid, 'title': text(video['meta']['title']), 'lengthSeconds': str(round(video['seconds'])),
            'navigationEndpoint': {'watchEndpoint': {'index': index}}, 'shortBylineText': byline,
            'thumbnail': thumbnails(vid)}})
    return {'responseContext': {'visitorData': 'VISITOR'},
            'contents': {'twoColumnWatchNextResults': {'playlist': {'playlist': {'contents': items}}}}}


def timedtext(vid):
    cues = VIDEOS[vid]['meta']['captions']['cues']
    body = ''.join(f'<p t="{round(a * 1000)}" d="{round((b - a) * 1000)}">{t}</p>' for a, b, t in cues)
    return f'<timedtext format="3"><body>{body}</body></timedtext>'


def hls_master(host, name, rates):
    lines = ['#EXTM3U']
    for rate in rates:
        v = HLS[name]['variants'][rate]
        lines += [f"#EXT-X-STREAM-INF:PROGRAM-ID=1,BANDWIDTH={v['bandwidth']},RESOLUTION={v['width']}x{v['height']}",
                  f'http://{host}/hls/{name}/{rate}/index.m3u8']
    return '\n'.join(lines) + '\n'


def hls_media(host, name, rate):
    """The variant's own playlist, its segments as absolute links."""
    return '\n'.join(f'http://{host}/hls/{name}/{rate}/{line}' if line.endswith('.ts') else line
                     for line in HLS[name]['variants'][rate]['lines'])


def signature(*parts):
    return hashlib.sha256('~'.join(map(str, parts)).encode()).hexdigest()[:20]


def hotstar_error(message):
    return json.dumps({'errorDescription': '404', 'message': message, 'resultCode': 'KO'})


def site_page(name):
    meta, top = HLS[name]['meta'], max(HLS[name]['variants'].values(), key=lambda v: v['height'])
    ld = {'@context': 'https://schema.org', '@type': 'VideoObject', 'name': meta['title'],
          'author': {'@type': 'Person', 'name': meta['uploader']}, 'duration': f"PT{round(top['seconds'])}S",
          'thumbnailUrl': f'http://127.0.0.1:{PORT}/hls/{name}/poster.jpg',
          'contentUrl': f'http://127.0.0.1:{PORT}/hls/{name}/master.m3u8', 'encodingFormat': 'application/x-mpegURL'}
    return (f'<!DOCTYPE html><html><head><title>{meta["title"]}</title>'
            f'<script type="application/ld+json">{json.dumps(ld)}</script></head><body></body></html>')


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def log_message(self, fmt, *args):
        sys.stderr.write('%s %s\n' % (self.headers.get('Host', '-') if hasattr(self, 'headers') else '-', fmt % args))

    def do_CONNECT(self):
        self.send_response(200, 'Connection established')
        self.end_headers()
        context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        context.load_cert_chain(CERT)
        Handler(context.wrap_socket(self.connection, server_side=True), self.client_address, self.server)
        self.close_connection = True

    def do_GET(self):
        self.answer()

    def do_POST(self):
        self.answer()

    def do_HEAD(self):
        self.answer()

    def reply(self, status, body=b'', kind='text/plain', headers=()):
        if isinstance(body, str):
            body = body.encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', kind)
        self.send_header('Content-Length', str(len(body)))
        for header in headers:
            self.send_header(*header)
        self.end_headers()
        if self.command != 'HEAD':
            self.wfile.write(body)

    def answer(self):
        url = urllib.parse.urlsplit(self.path)
        host = (url.hostname or self.headers.get('Host', '')).split(':')[0]
        query = dict(urllib.parse.parse_qsl(url.query))
        length = int(self.headers.get('Content-Length') or 0)
        body = json.loads(self.rfile.read(length) or b'{}') if self.command == 'POST' else {}
        route = getattr(self, 'route_' + host.replace('.', '_').replace('-', '_'), None)
        if host in SITE_HOSTS:
            route = self.route_site
        if not route:
            return self.reply(502, f'{host} is not served by this stand-in')
        try:
            route(url.path, query, body)
        except (KeyError, ValueError, IndexError, FileNotFoundError) as error:
            self.reply(404, f'not found: {error!r}')

    def send_file(self, path, kind, first=0, last=None):
        with open(path, 'rb') as f:
            data = f.read()
        self.reply(200, data[first:(len(data) if last is None else last + 1)], kind)

    # YouTube
    def route_www_youtube_com(self, path, query, body):
        if path == '/watch':
            self.reply(200, watch_page(query['v']), 'text/html; charset=utf-8')
        elif path == '/sw.js_data':
            self.reply(200, VISITOR, 'application/json')
        elif path == '/youtubei/v1/player':
            self.reply(200, json.dumps(player_response(body['videoId'])), 'application/json')
        elif path == '/youtubei/v1/browse':
            self.reply(200, json.dumps(playlist_browse(body['browseId'])), 'application/json')
        elif path == '/youtubei/v1/next':
            self.reply(200, json.dumps(playlist_next(body['playlistId'])), 'application/json')
        elif path == '/videoplayback':
            stream = next(s for s in VIDEOS[query['id']]['streams'] if s['itag'] == int(query['itag']))
            first, last = (int(x) for x in query.get('range', f"0-{stream['size'] - 1}").split('-'))
            self.send_file(stream['path'], 'application/octet-stream', first, min(last, stream['size'] - 1))
        elif path == '/api/timedtext':
            self.reply(200, timedtext(query['v']), 'text/xml; charset=utf-8')
        else:
            self.reply(404, 'not found')

    route_youtube_com = route_www_youtube_com

    def route_img_youtube_com(self, path, query, body):
        self.send_file(VIDEOS[path.split('/')[2]]['thumbnail'], 'image/jpeg')

    # This machine's own site, for yt-dlp, and the HLS clips
    def route_site(self, path, query, body):
        parts = path.strip('/').split('/')
        if parts[0] == 'site':
            self.reply(200, site_page(parts[1]), 'text/html; charset=utf-8')
        else:
            self.route_hls(parts, self.headers.get('Host', f'127.0.0.1:{PORT}'))

    def route_hls(self, parts, host, rates=None, headers=()):
        name = parts[1]
        if parts[-1] == 'master.m3u8':
            self.reply(200, hls_master(host, name, rates or sorted(HLS[name]['variants'])),
                       'application/vnd.apple.mpegurl', headers)
        elif parts[-1] == 'index.m3u8':
            self.reply(200, hls_media(host, name, int(parts[2])), 'application/vnd.apple.mpegurl')
        elif parts[-1] == 'poster.jpg':
            self.send_file(f'{MEDIA}/hls/{name}/poster.jpg', 'image/jpeg')
        else:
            self.send_file(f'{MEDIA}/hls/{name}/{int(parts[2])}/{parts[3]}', 'video/mp2t')


    # Hotstar and Voot
    def route_getcdn_hotstar_com(self, path, query, body):
        page = HOTSTAR.get(query.get('id'))
        if not page:
            return self.reply(200, hotstar_error('Content not found'), 'application/json')
        expires = int(time.time()) + 3600
        rates = ','.join(map(str, page['rates']))
        src = (f"http://{STREAM_HOST}/hls/{page['media']}/{page['id']}_,{rates},.mp4.csmil/master.m3u8"
               f"?hdnea=exp={expires}~hmac={signature(page['id'], expires)}")
        self.reply(200, json.dumps({'errorDescription': '200', 'resultCode': 'OK', 'resultObj': {'src': src}}),
                   'application/json')

    def route_account_hotstar_com(self, path, query, body):
        page = HOTSTAR.get(query.get('contentId'))
        if not page:
            return self.reply(200, hotstar_error('Content not found'), 'application/json')
        seconds = max(v['seconds'] for v in HLS[page['media']]['variants'].values())
        info = {'contentId': page['id'], 'contentTitle': page['title'], 'episodeNumber': page['episode'],
                'duration': str(round(seconds))}
        self.reply(200, json.dumps({'errorDescription': '200', 'resultCode': 'OK', 'resultObj': {'contentInfo': [info]}}),
                   'application/json')

    def route_hotstar_akamaized_net(self, path, query, body):
        parts = path.strip('/').split('/')
        expires = int(time.time()) + 3600
        rates = [int(r) for r in parts[2].split(',') if r.isdigit() and int(r) in HLS[parts[1]]['variants']]
        cookies = [('Set-Cookie', f'hdntl=exp={expires}~hmac={signature(path, expires)}; path=/; domain={STREAM_HOST}'),
                   ('Set-Cookie', f'_alid_={signature(parts[1], expires)}; path=/; domain={STREAM_HOST}')]
        self.route_hls(parts, STREAM_HOST, rates, cookies)

    def route_wapi_voot_com(self, path, query, body):
        media = VOOT[str(body['MediaID'])]
        self.reply(200, json.dumps({'status': 'ok', 'assets': {
            'MediaID': media['id'], 'MediaName': media['name'], 'EntryId': '0_' + media['id']}}), 'application/json')

    def route_cdnapi_voot_com(self, path, query, body):
        entry = query['entryId']
        media = VOOT[entry[2:]]
        variants = HLS[media['media']]['variants']
        flavors = [{'id': f'{entry}_{rate}', 'entryId': entry, 'width': variants[rate]['width'],
                    'height': variants[rate]['height'], 'bitrate': variants[rate]['bandwidth'] // 1000,
                    'frameRate': variants[rate]['fps'], 'description': variants[rate]['codec']} for rate in media['rates']]
        self.reply(200, json.dumps([{'id': entry, 'name': media['name']}, {'flavorAssets': flavors}]), 'application/json')


class Server(http.server.ThreadingHTTPServer):
    daemon_threads = True


if __name__ == '__main__':
    server = Server(('127.0.0.1', PORT), Handler)
    print('ready', flush=True)
    server.serve_forever()
