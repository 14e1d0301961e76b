#!/bin/sh
# Changes a system user's password: ./change_password.sh USER OLDPASSWORD NEWPASSWORD prints "password changed" when
# the old password is the user's and the new one is set (the Linux tools and first-start password forms).
if ! "$(dirname "$0")/check_passwd" "$1" "$2"; then echo "Current password incorrect, nothing changed"; exit 1; fi
if printf '%s:%s\n' "$1" "$3" | chpasswd; then echo "password changed"; else echo "Setting the new password failed"; exit 1; fi
