// Shows the debug messages that the web server relays from the board's serial port.
// The web socket port is the server's default (WEBSOCKETPORT in Start-WebServer.bat).
window.addEventListener("load", function () {
  var status = document.getElementById("status");
  var messages = document.getElementById("messages");
  var socket = new WebSocket("ws://" + (location.hostname || "127.0.0.1") + ":8213/");
  socket.onopen = function () { status.textContent = "Connected"; };
  socket.onclose = function () { status.textContent = "Not connected"; };
  socket.onmessage = function (e) { messages.textContent += e.data + "\n"; };
});
