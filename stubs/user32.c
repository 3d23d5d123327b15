/* Stand-in for the two USER32.DLL entries the game declares: mouse_event, which on Windows
   injects a button press at the pointer, and DestroyIcon, which frees an icon handle. Neither has
   a Linux counterpart under Mono's Windows Forms; both accept the call and do nothing. */
void mouse_event(int flags, int dx, int dy, int buttons, int extra) { (void)flags; (void)dx; (void)dy; (void)buttons; (void)extra; }
int DestroyIcon(void *icon) { (void)icon; return 1; }
