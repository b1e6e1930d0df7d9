// Serves WebDAV (the npm package webdav-server, in memory) on loopback for the WebDavProvider tests:
// node server.js PORT [chunked]. With "chunked" every reply goes out with no length, chunked, as a
// server that streams its replies sends it.
const webdav = require('webdav-server').v2;
const server = new webdav.WebDAVServer({ hostname: '127.0.0.1', port: Number(process.argv[2]) });
if (process.argv[3] === 'chunked') {
  server.beforeRequest((ctx, next) => {
    const setHeader = ctx.response.setHeader;
    ctx.response.setHeader = (name, value) =>
      name.toLowerCase() === 'content-length' ? ctx.response : setHeader.call(ctx.response, name, value);
    next();
  });
}
server.start((http) => console.log('WebDAV on http://127.0.0.1:' + http.address().port));
