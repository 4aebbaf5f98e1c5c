# Closes the window titled argv[1] on $DISPLAY as a window manager's close button does: it sends
# the window the WM_DELETE_WINDOW request. Needs Debian's python3-xlib; JobTests runs it.
import sys
from Xlib import X, display
from Xlib.protocol.event import ClientMessage

conn = display.Display()
pending = [conn.screen().root]
while pending:
    window = pending.pop()
    if window.get_wm_name() == sys.argv[1]:
        request = [conn.intern_atom("WM_DELETE_WINDOW"), X.CurrentTime, 0, 0, 0]
        window.send_event(ClientMessage(window=window, client_type=conn.intern_atom("WM_PROTOCOLS"), data=(32, request)))
        conn.flush()
        sys.exit(0)
    pending.extend(window.query_tree().children)
sys.exit("no window titled " + sys.argv[1])
