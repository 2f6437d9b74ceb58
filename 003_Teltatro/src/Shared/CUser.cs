/*
 * User account record: login, email, phone and a password string; name, surname and a birth date
 * kept as text; photo bytes, country and city. It also holds optional creation and activation
 * times and an Enable flag.
 */
using Teltatro.Pool.Models;
using System;

namespace Teltatro.Shared
{
    public class CUser
    {
        public int Id { get; set; }
        public string Login { get; set; }
        public string Email { get; set; }
        public string Phone { get; set; }
        public string Password { get; set; }
        public string Name { get; set; }
        public string SurName { get; set; }
        public string BirthDate { get; set; }
        public byte[] Photo { get; set; }
        public string Country { get; set; }
        public string City { get; set; }
        public DateTime? CreateTime { get; set; }
        public DateTime? ActivateTime { get; set; }
        public bool Enable { get; set; }
    }
}
