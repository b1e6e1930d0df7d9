// Serves WebDAV (the npm package webdav-server, in memory) on loopback for the WebDavProvider tests:
// node server.js PORT
const webdav = require('webdav-server').v2;
const server = new webdav.WebDAVServer({ hostname: '127.0.0.1', port: Number(process.argv[2]) });
server.start((http) => console.log('WebDAV on http://127.0.0.1:' + http.address().port));
