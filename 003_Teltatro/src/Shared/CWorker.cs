/*
 * Staff record with contact and personal data, an optional birth date and photo bytes. It carries
 * WinAppLogin and WinAppPassword with the WinAppActiv flag, plus four independent role flags
 * (admin, mobile, selling, finance) that can be combined freely.
 */
using System;

namespace Teltatro.Shared
{
    public class CWorker
    {
        public int Id { get; set; }
        public string Email { get; set; }
        public string Phone { get; set; }
        public string Name { get; set; }
        public string SurName { get; set; }
        public string SecondName { get; set; }
        public string Country { get; set; }
        public string City { get; set; }
        public DateTime? BirthDate { get; set; }
        public byte[] Photo { get; set; }
        public string WinAppPassword { get; set; }
        public string WinAppLogin { get; set; }
        public bool WinAppActiv { get; set; }
        public bool RoleAdmin { get; set; }
        public bool RoleMobile { get; set; }
        public bool RoleSelling { get; set; }
        public bool RoleFinance { get; set; }
    }
}
