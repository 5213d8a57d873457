<%@ Control Language="C#" %><p class="headlines">Headlines from the user control</p>
