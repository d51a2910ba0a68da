// Stand-in for the suite's mail server: an SMTP server on 127.0.0.1 built on smtp-server. It accepts
// the login the library sends and writes each message to the folder given at its start, as received
// (headers and body), after X-Envelope-From, X-Envelope-To and X-Auth-User lines for the envelope
// and the login.
// Usage: node server.js <folder> [port]
const fs = require('fs');
const path = require('path');
const { SMTPServer } = require('smtp-server');

const folder = process.argv[2];
const port = Number(process.argv[3] || 25);
let counter = 0;
fs.mkdirSync(folder, { recursive: true });

const server = new SMTPServer({
  authOptional: true,
  allowInsecureAuth: true,
  disabledCommands: ['STARTTLS'],
  onAuth(auth, session, callback) {
    callback(null, { user: auth.username });
  },
  onData(stream, session, callback) {
    const chunks = [];
    stream.on('data', (chunk) => chunks.push(chunk));
    stream.on('end', () => {
      counter += 1;
      const envelope = [
        'X-Envelope-From: ' + (session.envelope.mailFrom ? session.envelope.mailFrom.address : ''),
        'X-Envelope-To: ' + session.envelope.rcptTo.map((r) => r.address).join(', '),
        'X-Auth-User: ' + (session.user || ''),
      ].join('\r\n') + '\r\n';
      const name = `${String(Date.now()).padStart(15, '0')}-${String(counter).padStart(6, '0')}.eml`;
      fs.writeFileSync(path.join(folder, name), envelope + Buffer.concat(chunks).toString('utf8'));
      callback();
    });
  },
});

server.listen(port, '127.0.0.1', () => console.log('listening on 127.0.0.1:' + port));

// With STANDIN_PARENT_PID set, the server stops when that process is gone.
const parentPid = Number(process.env.STANDIN_PARENT_PID || 0);
if (parentPid) {
  setInterval(() => {
    try { process.kill(parentPid, 0); } catch (e) { process.exit(0); }
  }, 1000).unref();
}
